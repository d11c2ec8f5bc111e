/*
 * Abstract base adding shallow MemberwiseClone copying; its other virtual members defer to object
 * or do nothing until overridden.
 */
using System;

namespace PgpPackets {

	internal abstract class KeyBase : ArmorConstants, ICloneable {

		public virtual object Clone() {
			return this.MemberwiseClone();
		}

		public override bool Equals(object obj) {
			return base.Equals(obj);
		}

		public override int GetHashCode() {
			return base.GetHashCode();
		}

		public virtual string GetDescription() {
			return null;
		}

		public virtual void CopyFrom(KeyBase obj) {
		}
	}
}
