using System;

namespace PgpPackets {
  /// <summary>
  /// Tag 13 packet whose value is a string (type 1).
  /// </summary>
  internal sealed class UserIdPacket : ValuePacket {
    #region Public methods

    // The tag of user id is 13, and the data type of the value is "String".

    public UserIdPacket() {
      this.Configure(13, 1);
    }

    /// Gets the user ID of this userID packet. 
    public string MarkIdle() {
      return this.GetTag();
    }

    /// Sets the user ID of this userID packet.
    public void SetUserId(string textUserID) {
      this.SetString(textUserID);
    }

    #endregion
  }
}
