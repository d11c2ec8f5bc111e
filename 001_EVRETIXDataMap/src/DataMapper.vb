' Loads keyword-based mapping rules from XML files and uses them to fill in fields of bank
' transaction and bill tables. A group table read from DMGroups.xml in the given folder lists the
' rule files with a display name, a GroupID and an Active flag. The keyed constructor first
' reconciles those flags with a web-service subscription list, and both constructors then load the
' file named in the group table's first row into DataMap_TB. The Map and Match methods turn each
' rule's comma-separated Keywords into DataView RowFilter expressions or substring tests, then
' copy the rule's values into matching rows, mostly only into fields that are still empty. The
' Read and Save methods switch or persist the loaded rule file and the group table, sharing
' DataMap_TB and _DMFullFileName, so a rule file must be loaded before any matching call.
Imports System.IO
Imports System.Data
Imports VelvoTix.CommonClasses.CommonTables
Imports VelvoTix.CommonClasses.CommonFucntions
Imports VelvoTix.CommonClasses
Imports VelvoTix.CommonClasses.CommonStructs
Imports EVRETIX.DataMap.DataMap

Public Class DataMapper
    ''' <summary>
    ''' Rules currently in use (Keywords, Payee, Account, TranClass, TranType, CustomerJob, Order,
    ''' Field2Match, MatchExact and so on). Every matching method reads this table, and the Read
    ''' methods refill or replace it.
    ''' </summary>
    Public DataMap_TB As DataMapsDataTable
    ''' <summary>
    ''' Group table with one row per rule file: FileName, DisplayName, GroupID and Active. Both
    ''' constructors treat row 0 as the default rule file.
    ''' </summary>
    Public DataMapFile_TB As DMGroupsDataTable
    ''' <summary>
    ''' Number of group rows whose Active flag is true. Only the keyed constructor sets it, so it
    ''' stays 1 otherwise.
    ''' </summary>
    Public DataMapNumber As Integer = 1

    Const c_GroupFileName = "DMGroups.xml"
    ''' <summary>
    ''' Prefix for rule files created by VerifySubscriptions, giving names such as AutoFill0.xml and
    ''' AutoFill3.xml.
    ''' </summary>
    Const c_DMFile_Prefix = "AutoFill"
    ''' <summary>
    ''' Folder that holds DMGroups.xml and every rule file. CopyDataMapFiles is the only method that
    ''' changes it after construction.
    ''' </summary>
    Private _FilePath As String
    ''' <summary>
    ''' Full path of the rule file now loaded in DataMap_TB. SaveDataMap writes back to this path.
    ''' </summary>
    Private _DMFullFileName As String
    Private _GroupFullFileName As String
    Private _UseClasses As Boolean
    ''' <summary>
    ''' DisplayName of the loaded group row, or the raw path when ReadLocalDataMapFile did the
    ''' loading.
    ''' </summary>
    Private _CurrentFileName As String
    Private p_DataMappings As DataMapperForm

    Public ReadOnly Property CurrentFileName() As String
        Get
            Return _CurrentFileName
        End Get
    End Property

    ''' <summary>
    ''' Leaves both tables Nothing. ReadLocalDataMapFile creates DataMap_TB itself, so it is the
    ''' load that works directly after this constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Has two independent Try blocks: the first loads and reconciles the group table, and the
    ''' second loads the rule file that row 0 names. A failure in the first is only logged, so the
    ''' second still runs against whatever the group table holds.
    ''' </summary>
    Public Sub New(ByVal iPath As String, softwareKey As String)
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        _FilePath = iPath
        _GroupFullFileName = _FilePath & "\DMGroups.xml"
        Try
            ' The table is created before ReadXml so that the FileNotFoundException path below
            ' still has an empty table to fill and write.
            If Me.DataMapFile_TB Is Nothing Then Me.DataMapFile_TB = New DMGroupsDataTable
            Me.DataMapFile_TB.ReadXml(_GroupFullFileName)
            ' Runs after ReadXml so the subscription check compares the service's list with the
            ' rows already on disk. The file is then rewritten so the updated Active flags
            ' persist.
            VerifySubscriptions(softwareKey)
            DataMapFile_TB.AcceptChanges()
            DataMapFile_TB.WriteXml(_GroupFullFileName)
            Me._DMFullFileName = iPath & "\" & Me.DataMapFile_TB.Rows(0).Item("FileName")
            ' A filtered view counts active rows; for example, three group rows with two of them
            ' active gives DataMapNumber = 2.
            Dim activeview As New DataView(DataMapFile_TB)
            activeview.RowFilter = "Active=true"
            DataMapNumber = activeview.Count
        Catch ex As FileNotFoundException
            ' No group file exists yet, so the table is empty. VerifySubscriptions may add rows to
            ' it, and writing it creates DMGroups.xml.
            VerifySubscriptions(softwareKey)
            DataMapFile_TB.AcceptChanges()
            DataMapFile_TB.WriteXml(_GroupFullFileName)
            Logger.log.Error("Verifying Subscriptiosn", ex)
        Catch ex As Exception
            Logger.log.Error("Verifying Subscriptiosn", ex)
        End Try

        Try
            If Me.DataMap_TB Is Nothing Then Me.DataMap_TB = New DataMapsDataTable
            ' Reset first, so that if Rows(0) throws because the group table is empty, the path
            ' stays blank instead of keeping an older value. The general handler then logs that
            ' error.
            Me._DMFullFileName = ""
            Me._DMFullFileName = iPath & "\" & Me.DataMapFile_TB.Rows(0).Item("FileName")
            _CurrentFileName = Me.DataMapFile_TB.Rows(0).Item("DisplayName")
            ' ReadXml is followed by AcceptChanges so the loaded rules count as unmodified.
            DataMap_TB.ReadXml(_DMFullFileName)
            DataMap_TB.AcceptChanges()
        Catch ex As FileNotFoundException
            'does not exist yet, we will create it later
            If Not HasConversion(iPath) Then
                ' Writes an empty DataMap dataset only when no legacy Autofill.xml was converted,
                ' so the rule file exists for later reads and saves.
                Dim datamap As New DataMap
                datamap.WriteXml(_DMFullFileName)
                Logger.log.Info("Creating new DataMap File" & Me._DMFullFileName, ex)
            End If
        Catch ex As Exception
            Logger.log.Error("Reading DataMap File", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub


    ''' <summary>
    ''' Same two-step load as the keyed constructor, but with no subscription check, no legacy
    ''' conversion and no DataMapNumber update.
    ''' </summary>
    Public Sub New(ByVal iPath As String)
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        _FilePath = iPath
        _GroupFullFileName = _FilePath & "\DMGroups.xml"
        Try

            If Me.DataMapFile_TB Is Nothing Then Me.DataMapFile_TB = New DMGroupsDataTable
            Me.DataMapFile_TB.ReadXml(_GroupFullFileName)
            DataMapFile_TB.AcceptChanges()
            DataMapFile_TB.WriteXml(_GroupFullFileName)
            Me._DMFullFileName = iPath & "\" & Me.DataMapFile_TB.Rows(0).Item("FileName")
        Catch ex As FileNotFoundException
            ' The group file is missing, so this writes an empty table. The Rows(0) lookups in the
            ' next block then fail and are logged.
            DataMapFile_TB.AcceptChanges()
            DataMapFile_TB.WriteXml(_GroupFullFileName)
            Logger.log.Error("Verifying Subscriptions", ex)
        Catch ex As Exception
            Logger.log.Error("Verifying Subscriptiosn", ex)
        End Try

        Try
            If Me.DataMap_TB Is Nothing Then Me.DataMap_TB = New DataMapsDataTable
            Me._DMFullFileName = ""
            Me._DMFullFileName = iPath & "\" & Me.DataMapFile_TB.Rows(0).Item("FileName")
            _CurrentFileName = Me.DataMapFile_TB.Rows(0).Item("DisplayName")
            DataMap_TB.ReadXml(_DMFullFileName)
            DataMap_TB.AcceptChanges()
        Catch ex As FileNotFoundException
            'does not exist yet, we will create it later
            Dim datamap As New DataMap
            ' Creates an empty rule file at the row-0 path so later ReadDataMapFile or SaveDataMap
            ' calls find a file there.
            datamap.WriteXml(Me._DMFullFileName)
            Logger.log.Error("Creating new DataMap File" & Me._DMFullFileName, ex)
        Catch ex As Exception
            Logger.log.Error("Reading DataMap File", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Applies the rules in table order, not sorted by Order, to every row whose Memo contains all
    ''' of a rule's keywords. A field is filled only when the rule has a value and the row's field
    ''' is still empty, so the first matching rule in the table wins each field.
    ''' </summary>
    Public Sub MapTransactions(ByRef oBankTrans_DT As BankTransactionsDataTable)
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i, j As Integer
        Dim i_DataMapRow As DataMap.DataMapsRow
        ' One view is reused for every rule; assigning RowFilter re-filters the same table each
        ' time.
        Dim i_DataView As New DataView(oBankTrans_DT)
        Dim Newsort As String
        Dim rowTest As DataRowView

        Dim filteradd, keywordadd As String
        Dim keywords() As String
        For j = 0 To DataMap_TB.Count - 1

            i_DataMapRow = Me.DataMap_TB(j)
            Try
                filteradd = ""
                keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                ' Each keyword goes through FilterSafeString before it is embedded inside the
                ' quoted LIKE pattern.
                keywordadd = FilterSafeString(keywords(0))
                filteradd = "Memo like '%" & keywordadd & "%'"
                ' Keywords are ANDed together; for example, "ACME,FUEL" becomes "Memo like
                ' '%ACME%' AND Memo like '%FUEL%'".
                If keywords.Length > 1 Then
                    For k = 1 To keywords.Length - 1
                        keywordadd = FilterSafeString(keywords(k))
                        filteradd = filteradd & " AND Memo like '%" & keywordadd & "%'"
                    Next
                End If
                ' An invalid filter expression throws here. The catch below logs it, shows a
                ' message box and moves on to the next rule.
                i_DataView.RowFilter = filteradd

                ' Only columns other than Memo are written, so the filtered set of rows does not
                ' change while it is being iterated.
                For i = 0 To i_DataView.Count - 1
                    rowTest = i_DataView.Item(i)
                    If Not String.IsNullOrEmpty(i_DataMapRow.Payee) Then
                        If String.IsNullOrEmpty(rowTest("Payee").ToString) Then rowTest("Payee") = i_DataMapRow.Payee.ToString
                    End If
                    If Not String.IsNullOrEmpty(i_DataMapRow.Account) Then
                        If String.IsNullOrEmpty(rowTest("Account").ToString) Then rowTest("Account") = i_DataMapRow.Account.ToString
                    End If
                    If Not String.IsNullOrEmpty(i_DataMapRow.TranClass) Then
                        If String.IsNullOrEmpty(rowTest("TranClass").ToString) Then rowTest("TranClass") = i_DataMapRow.TranClass
                    End If
                    If Not String.IsNullOrEmpty(i_DataMapRow.TranType) Then
                        If String.IsNullOrEmpty(rowTest("TranType").ToString) Then rowTest("TranType") = i_DataMapRow.TranType
                    End If
                    If Not String.IsNullOrEmpty(i_DataMapRow.CustomerJob) Then
                        If String.IsNullOrEmpty(rowTest("CustomerJob").ToString) Then rowTest("CustomerJob") = i_DataMapRow.CustomerJob
                    End If
                Next
            Catch ex As Exception
                ' The failing rule's Keywords text is logged and shown so the user can find and
                ' edit that rule.
                Logger.log.Error("Error mapping data for pattern: " & i_DataMapRow.Item("Keywords"), ex)
                MsgBox("Error mapping data for keyword: " & i_DataMapRow.Item("Keywords") & " Please edit the keyword.", MsgBoxStyle.Exclamation)
            End Try
        Next
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Uses the same Memo-keyword matching as the bank overload but writes into bill columns: Payee
    ''' goes to Vendor, Account to ExpAccount and TranClass to BillClass. TranType and CustomerJob
    ''' are not applied.
    ''' </summary>
    Public Sub MapTransactions(ByRef billTable As BillsDataTable)
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i, j As Integer
        Dim i_DataMapRow As DataMap.DataMapsRow
        Dim i_DataView As New DataView(billTable)
        Dim Newsort As String
        Dim rowTest As DataRowView

        Dim filteradd, keywordadd As String
        Dim keywords() As String
        For j = 0 To DataMap_TB.Count - 1
            i_DataMapRow = Me.DataMap_TB(j)
            Try
                filteradd = ""
                keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                keywordadd = FilterSafeString(keywords(0))
                filteradd = "Memo like '%" & keywordadd & "%'"
                If keywords.Length > 1 Then
                    For k = 1 To keywords.Length - 1
                        keywordadd = FilterSafeString(keywords(k))
                        filteradd = filteradd & " AND Memo like '%" & keywordadd & "%'"
                    Next
                End If
                ' Every row the filter keeps is a candidate; each target column is filled only if
                ' it is still empty.
                i_DataView.RowFilter = filteradd

                For i = 0 To i_DataView.Count - 1
                    rowTest = i_DataView.Item(i)
                    If Not String.IsNullOrEmpty(i_DataMapRow.Payee) Then
                        If String.IsNullOrEmpty(rowTest("Vendor").ToString) Then rowTest("Vendor") = i_DataMapRow.Payee.ToString
                    End If
                    If Not String.IsNullOrEmpty(i_DataMapRow.Account) Then
                        If String.IsNullOrEmpty(rowTest("ExpAccount").ToString) Then rowTest("ExpAccount") = i_DataMapRow.Account.ToString
                    End If
                    If Not String.IsNullOrEmpty(i_DataMapRow.TranClass) Then
                        If String.IsNullOrEmpty(rowTest("BillClass").ToString) Then rowTest("BillClass") = i_DataMapRow.TranClass
                    End If
                Next
            Catch ex As Exception
                Logger.log.Error("Error mapping data for pattern: " & i_DataMapRow.Item("Keywords"), ex)
                MsgBox("Error mapping data for keyword: " & i_DataMapRow.Item("Keywords") & " Please edit the keyword.", MsgBoxStyle.Exclamation)
            End Try
        Next
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    'using datamappings applies mapping rules to the trans list if the match
    'datamappings take precedence to the default values
    'only applies the default values if there is no datamapping information
    Public Sub MatchTransactions(ByRef oTranList As BankTransactionsDataTable, ByVal defpayee As String,
    ByVal defaccount As String, defincaccount As String, ByVal defclass As String, ByVal useclass As Boolean)
        ' Works in two passes. First every rule is applied in Order, filling empty Payee, Account,
        ' TranClass and CustomerJob fields, so the lowest-ordered matching rule wins each field.
        ' Then the defaults fill whatever is still empty.
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Dim i_Tran As BankTransaction
        Dim transaction_list As New ArrayList
        Dim str As String = ","
        ' The view is sorted by the Order column so rules are tried lowest Order first.
        Dim i_MapsView As New DataView(DataMap_TB)
        Dim i_TransView As New DataView(oTranList)
        Dim i_DataMapRow As DataRowView
        'sort the mappings by order
        i_MapsView.Sort = "Order"
        'loop through the mappings
        Try
            transaction_list = New ArrayList
            Dim keywords() As String
            Dim filteradd, keywordadd As String
            For i = 0 To i_MapsView.Count - 1
                Try
                    i_DataMapRow = i_MapsView.Item(i)

                    filteradd = ""
                    keywordadd = ""
                    ' Keywords are split on commas, and every part must appear in the matched
                    ' column for a row to be selected.
                    keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                    keywordadd = FilterSafeString(keywords(0))
                    ' Field2Match names the column to search; when it is empty, Memo is used.
                    If String.IsNullOrEmpty(i_DataMapRow.Item("Field2Match").ToString) Then
                        filteradd = "Memo like '%" & keywordadd & "%'"
                        If keywords.Length > 1 Then
                            For k = 1 To keywords.Length - 1
                                keywordadd = FilterSafeString(keywords(k))
                                filteradd = filteradd & " AND Memo like '%" & keywordadd & "%'"
                            Next
                        End If
                    Else
                        ' For example, Field2Match "Payee" with Keywords "Shell" gives "Payee like
                        ' '%Shell%'". The column name is inserted as stored, and only the keywords
                        ' pass through FilterSafeString.
                        filteradd = i_DataMapRow.Item("Field2Match").ToString & " like '%" & keywordadd & "%'"
                        If keywords.Length > 1 Then
                            For k = 1 To keywords.Length - 1
                                keywordadd = FilterSafeString(keywords(k))
                                filteradd = filteradd & " AND " & i_DataMapRow.Item("Field2Match").ToString & " like '%" & keywordadd & "%'"
                            Next
                        End If
                    End If
                    ' Payee, Account, TranClass and CustomerJob are never columns in this filter
                    ' unless Field2Match names one of them. In that case a fill can drop rows from
                    ' the view during the loop below.
                    i_TransView.RowFilter = filteradd

                    'apply mapping changes
                    For j = 0 To i_TransView.Count - 1
                        'use datamapping payee if exists 
                        If String.IsNullOrEmpty(i_TransView.Item(j).Item("Payee").ToString) Then i_TransView.Item(j).Item("Payee") = i_DataMapRow.Item("Payee")
                        ' Rule values are copied even when they are empty or null. That leaves the
                        ' field empty, so a later rule in Order can still fill it.
                        If String.IsNullOrEmpty(i_TransView.Item(j).Item("Account").ToString) Then i_TransView.Item(j).Item("Account") = i_DataMapRow.Item("Account")
                        If String.IsNullOrEmpty(i_TransView.Item(j).Item("TranClass").ToString) Then i_TransView.Item(j).Item("TranClass") = i_DataMapRow.Item("TranClass")
                        If String.IsNullOrEmpty(i_TransView.Item(j).Item("CustomerJob").ToString) Then i_TransView.Item(j).Item("CustomerJob") = i_DataMapRow.Item("CustomerJob")
                    Next
                Catch ex As Exception
                    ' Unlike MapTransactions, a failing rule is only logged here and no message is
                    ' shown.
                    Logger.log.Error("Error processing keyword: " & i_DataMapRow.Item("Keywords"), ex)
                End Try
            Next

            'Next apply default values to transactions with no payee or account
            i_TransView.RowFilter = ""
            ' Second pass over all rows; the filter was cleared just above, so rows no rule
            ' matched are included.
            For i = 0 To i_TransView.Count - 1
                'use the default payee if the transaction was not mapped
                If Not String.IsNullOrEmpty(defpayee) Then
                    If String.IsNullOrEmpty(i_TransView.Item(i)("Payee").ToString) Then
                        i_TransView.Item(i)("Payee") = defpayee
                    End If
                End If
                'use the default account if the transaction was not mapped
                If i_TransView.Item(i)("Amount") < 0 Then
                    ' The sign of Amount picks the default. For example, -25.00 gets defaccount,
                    ' while 0 or 40.00 gets defincaccount; either is used only if the Account
                    ' field is still empty.
                    If Not String.IsNullOrEmpty(defaccount) Then
                        If String.IsNullOrEmpty(i_TransView.Item(i)("Account").ToString) Then
                            i_TransView.Item(i)("Account") = defaccount
                        End If
                    End If
                Else
                    If Not String.IsNullOrEmpty(defincaccount) Then
                        If String.IsNullOrEmpty(i_TransView.Item(i)("Account").ToString) Then
                            i_TransView.Item(i)("Account") = defincaccount
                        End If
                    End If
                End If
                'if we are using classes then add in the class
                If useclass And Not String.IsNullOrEmpty(defclass) Then
                    ' The class default is applied only when useclass is true and defclass is
                    ' non-empty.
                    If String.IsNullOrEmpty(i_TransView.Item(i)("TranClass").ToString) Then
                        i_TransView.Item(i)("TranClass") = defclass
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception outside the per-rule handler ends the method, leaving the remaining
            ' rows without defaults.
            Logger.log.Error("Error processing datamappings.", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    'use datamappings to map specific field(field parameter) in a transaction(by ref transaction parameter)
    'if a datamapping exists match all mappings based on their order
    Public Sub MatchTransactionField(ByVal field As String, ByRef transaction As BankTransactionsRow)
        ' Tests one in-memory row with String.Contains, which is ordinal and case-sensitive,
        ' instead of a LIKE filter. Every matching rule overwrites the field, so the last matching
        ' rule in Order decides it. Account, TranClass and CustomerJob are filled only while
        ' empty, so the first match decides those.
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Dim transaction_list As New ArrayList
        Dim str As String = ","
        Dim i_MapsView As New DataView(DataMap_TB)
        Dim i_DataMapRow As DataRowView
        Dim filteradd, keywordadd As String
        Dim match As Boolean = True
        'sort the mappings by order
        i_MapsView.Sort = "Order"
        'loop through the mappings
        Try
            For i = 0 To i_MapsView.Count - 1
                Try
                    match = True
                    i_DataMapRow = i_MapsView.Item(i)
                    filteradd = ""
                    keywordadd = ""
                    Dim keywords() As String
                    keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                    For j = 0 To keywords.Length - 1
                        keywordadd = FilterSafeString(keywords(j))
                        ' All keywords, in their FilterSafeString form, must appear in the row's
                        ' field; the first miss ends the test for this rule.
                        If Not transaction(field).ToString.Contains(keywordadd) Then
                            match = False
                            Exit For
                        End If
                    Next
                    'apply mapping changes
                    If match Then
                        'use datamapping value if exists
                        transaction(field) = i_DataMapRow.Item(field)
                        If String.IsNullOrEmpty(transaction("Payee").ToString) Then
                        End If
                        ' These fills happen after the field is overwritten and only for fields
                        ' still empty, so the earliest matching rule supplies them.
                        If String.IsNullOrEmpty(transaction("Account").ToString) Then transaction("Account") = i_DataMapRow.Item("Account")
                        If String.IsNullOrEmpty(transaction("TranClass").ToString) Then transaction("TranClass") = i_DataMapRow.Item("TranClass")
                        If String.IsNullOrEmpty(transaction("CustomerJob").ToString) Then transaction("CustomerJob") = i_DataMapRow.Item("CustomerJob")
                    End If
                Catch ex As Exception
                    Logger.log.Error("Error processing datamappings.", ex)
                End Try
            Next
        Catch ex As Exception
            Logger.log.Error("Error processing datamappings.", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    'use datamappings to map specific field(field parameter) in a transaction(by ref transaction parameter)
    'if a datamapping exists match all mappings based on their order
    Public Sub MatchTransactionField(ByVal field As String, ByRef transaction As DataRow)
        ' Same keyword test as the typed-row overload, but only the named field is written, so the
        ' last matching rule in Order wins. If the rule table has no column of that name,
        ' Item(field) throws, and that rule is logged and skipped.
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Dim transaction_list As New ArrayList
        Dim str As String = ","
        Dim i_MapsView As New DataView(DataMap_TB)
        Dim i_DataMapRow As DataRowView
        Dim filteradd, keywordadd As String
        Dim match As Boolean = True
        'sort the mappings by order
        i_MapsView.Sort = "Order"
        'loop through the mappings
        Try
            For i = 0 To i_MapsView.Count - 1
                Try
                    match = True
                    i_DataMapRow = i_MapsView.Item(i)
                    filteradd = ""
                    keywordadd = ""
                    Dim keywords() As String
                    keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                    For j = 0 To keywords.Length - 1
                        keywordadd = FilterSafeString(keywords(j))
                        ' A substring test on the field's text; for example, keywords "AB,12"
                        ' match "AB-12X" but not "ab-12X".
                        If Not transaction(field).ToString.Contains(keywordadd) Then
                            match = False
                            Exit For
                        End If
                    Next
                    'apply mapping changes
                    If match Then
                        'use datamapping value if exists
                        transaction(field) = i_DataMapRow.Item(field)
                    End If
                Catch ex As Exception
                    Logger.log.Error("Error processing datamappings.", ex)
                End Try
            Next
        Catch ex As Exception
            Logger.log.Error("Error processing datamappings.", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    'use datamappings to map specific field(field parameter) in a transaction(by ref transaction parameter)
    'if a datamapping exists match all mappings based on their order
    Public Sub MatchTransactionField(ByVal field As String, ByVal mapfield As String, ByRef transaction As DataRow)
        ' The rule's mapfield column is written into the transaction's field, so the column
        ' searched and the value taken can differ. Each matching rule overwrites the previous one,
        ' so the last match in Order wins.
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Dim transaction_list As New ArrayList
        Dim str As String = ","
        Dim i_MapsView As New DataView(DataMap_TB)
        Dim i_DataMapRow As DataRowView
        Dim filteradd, keywordadd As String
        Dim match As Boolean = True
        'sort the mappings by order
        i_MapsView.Sort = "Order"
        'loop through the mappings
        Try
            For i = 0 To i_MapsView.Count - 1
                Try
                    match = True
                    i_DataMapRow = i_MapsView.Item(i)
                    filteradd = ""
                    keywordadd = ""
                    Dim keywords() As String
                    keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                    For j = 0 To keywords.Length - 1
                        keywordadd = FilterSafeString(keywords(j))
                        ' Exact mode applies only when the stored MatchExact value equals the
                        ' string "True"; any other value uses the substring test.
                        If i_DataMapRow.Item("MatchExact").Equals("True") Then
                            ' In exact mode every keyword must equal the whole field text.
                            If Not transaction(field).ToString.Equals(keywordadd) Then
                                match = False
                                Exit For
                            End If
                        Else
                            ' In substring mode every keyword must occur somewhere in the field
                            ' text.
                            If Not transaction(field).ToString.Contains(keywordadd) Then
                                match = False
                                Exit For
                            End If
                        End If
                    Next
                    'apply mapping changes
                    If match And i_DataMapRow.Row.Table.Columns.Contains(mapfield) Then
                        'use datamapping value if exists
                        transaction(field) = i_DataMapRow.Item(mapfield)
                    End If
                Catch ex As Exception
                    Logger.log.Error("Error processing datamappings.", ex)
                End Try
            Next
        Catch ex As Exception
            Logger.log.Error("Error processing datamappings.", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    'use datamappings to map specific field(field parameter) in a transaction(by ref transaction parameter)
    'if a datamapping exists match all mappings based on their order
    'if there is not match use the provided default value if there is no current value in the transaction field
    Public Sub MatchTransactionField(ByVal field As String, ByRef transaction As DataRow, ByVal defaultvalue As String)
        ' Unlike the other field overloads, the first rule in Order that matches and has the
        ' column wins, because the loop exits after writing. When the field is still empty
        ' afterwards, defaultvalue fills it. For example, an empty Payee with no rule containing
        ' an empty keyword gets defaultvalue.
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Dim transaction_list As New ArrayList
        Dim str As String = ","
        Dim i_MapsView As New DataView(DataMap_TB)
        Dim i_DataMapRow As DataRowView
        Dim filteradd, keywordadd As String
        Dim match As Boolean = True
        'sort the mappings by order
        i_MapsView.Sort = "Order"
        'loop through the mappings
        Try
            For i = 0 To i_MapsView.Count - 1
                Try
                    match = True
                    i_DataMapRow = i_MapsView.Item(i)
                    filteradd = ""
                    keywordadd = ""
                    Dim keywords() As String
                    keywords = i_DataMapRow.Item("Keywords").ToString.Split(",")
                    For j = 0 To keywords.Length - 1
                        keywordadd = FilterSafeString(keywords(j))
                        ' Rules match on the field's current text, so an empty field fails any
                        ' non-empty keyword.
                        If Not transaction(field).ToString.Contains(keywordadd) Then
                            match = False
                            Exit For
                        End If
                    Next
                    'apply mapping changes
                    If match Then
                        ' Without this check a rule lacking the column would throw, and the loop
                        ' would go on to the next rule.
                        If i_DataMapRow.Row.Table.Columns.Contains(field) Then
                            'use datamapping value if exists
                            transaction(field) = i_DataMapRow.Item(field)
                            'first match takes the win
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    Logger.log.Error("Error processing datamappings.", ex)
                End Try
            Next

            'update with the default if necessary
            If String.IsNullOrEmpty(transaction(field).ToString) Then
                transaction(field) = defaultvalue
            End If
        Catch ex As Exception
            Logger.log.Error("Error processing datamappings.", ex)
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Loads the rule file whose group row has the given GroupID. If no row matches, the loop ends
    ''' with i equal to the row count, so Rows(i) throws, and the error is logged and rethrown.
    ''' </summary>
    Public Sub ReadDataMapFile(ByVal iFileID As String)
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Try
            For i = 0 To DataMapFile_TB.Rows.Count - 1
                If Me.DataMapFile_TB.Rows(i).Item("GroupID").ToString.Equals(iFileID) Then Exit For
            Next

            _DMFullFileName = _FilePath & "\" & Me.DataMapFile_TB.Rows(i).Item("FileName")
            ' Cleared first so rows from the previous file are not merged with the new ones.
            DataMap_TB.Clear()
            ' _CurrentFileName takes the group row's DisplayName.
            _CurrentFileName = Me.DataMapFile_TB.Rows(i).Item("DisplayName")
            DataMap_TB.ReadXml(_DMFullFileName)
            Me.DataMap_TB.AcceptChanges()
        Catch ex As FileNotFoundException
            ' A missing file is replaced with a new, empty table object and written out. Any code
            ' still holding the old DataMap_TB reference keeps the old rows.
            DataMap_TB = New DataMapsDataTable
            Me.DataMap_TB.WriteXml(_DMFullFileName)
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Throw ex
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Loads rules from an arbitrary full path. _CurrentFileName is set to that path rather than a
    ''' display name, and the table is created if needed, so this works after the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub ReadLocalDataMapFile(ByVal filename As String)
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            _DMFullFileName = filename
            If DataMap_TB Is Nothing Then DataMap_TB = New DataMapsDataTable Else DataMap_TB.Clear()
            _CurrentFileName = filename
            DataMap_TB.ReadXml(_DMFullFileName)
            Me.DataMap_TB.AcceptChanges()
        Catch ex As FileNotFoundException
            ' As in ReadDataMapFile, a missing file gets a new empty table object, written out to
            ' create the file.
            DataMap_TB = New DataMapsDataTable
            DataMap_TB.WriteXml(_DMFullFileName)
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Throw ex
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Asks the registration web service for the subscription list of this key. Each element is
    ''' later assigned to a group row's Active flag. On any exception it logs and returns Nothing.
    ''' </summary>
    Private Function GetDataMappings(ByVal softwarekey As String) As System.Array
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim DataMaps As System.Array
        Try
            Dim ws As New EVRETIX.DataMap.DataMapperWS.WS_Registration
            DataMaps = ws.GetSubscriptions(softwarekey)
            Return DataMaps
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return DataMaps
        End Try
    End Function

    ''' <summary>
    ''' Brings the group table in line with the subscription list; changes stay in memory until a
    ''' caller writes the table. A Nothing list changes no rows. The key's characters at positions
    ''' 15 to 18 decide which branch runs, and a key shorter than 19 characters throws into the
    ''' catch below.
    ''' </summary>
    Public Sub VerifySubscriptions(ByVal softwarekey As String)
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            Dim DataMaps As System.Array
            DataMaps = GetDataMappings(softwarekey)
            If DataMaps Is Nothing Then
                Dim Rtrn As String = ""
            ElseIf DataMaps.Length = 0 And softwarekey.Substring(15, 4).Equals("0005") And Me.DataMapFile_TB.Rows.Count = 0 Then
                'default to subscribed if this is tcms
                Me.DataMapFile_TB.AddDMGroupsRow(c_DMFile_Prefix & 0 & ".xml", "File 0", "", True)
            ElseIf Not softwarekey.Substring(15, 4).Equals("0005") Then
                ' Adds rows until the row count equals the list length. The For limit is evaluated
                ' once, so with 1 existing row and 3 entries the loop runs twice and adds
                ' AutoFill1.xml/"File 1" and AutoFill2.xml/"File 2".
                If DataMaps.Length > Me.DataMapFile_TB.Count Then
                    'increase the # of data files
                    Dim startNumber As Integer = Me.DataMapFile_TB.Count - 1
                    For i As Integer = 0 To DataMaps.Length - Me.DataMapFile_TB.Count - 1
                        Me.DataMapFile_TB.AddDMGroupsRow(c_DMFile_Prefix & Me.DataMapFile_TB.Count.ToString & ".xml", "File " & Me.DataMapFile_TB.Count.ToString, "", True)
                    Next
                End If

                'create subscriptions(documentids) if needed
                For i As Integer = 0 To Me.DataMapFile_TB.Count - 1
                    If DataMaps.Length - 1 >= i Then
                        Me.DataMapFile_TB(i).Active = DataMaps(i)
                    Else
                        'no record exists(renewal date reset) revert to non subscription
                        Me.DataMapFile_TB(i).Active = False
                    End If
                Next
            End If
            ' Records the time of the last successful check, including the case where the service
            ' returned Nothing.
            My.Settings.LastVerifyDate = Date.Now
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            ' On failure, every group row is deactivated once more than 15 days have passed since
            ' the last successful check; for example, a check 20 days old triggers it.
            If My.Settings.LastVerifyDate.AddDays(15) < Date.Now Then
                'shut down all future downloads
                For i As Integer = 0 To Me.DataMapFile_TB.Count - 1
                    Me.DataMapFile_TB(i).Active = False
                Next
            End If
        End Try
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Commits pending edits, then writes the rules to the file currently loaded. Errors are logged
    ''' and rethrown.
    ''' </summary>
    Public Sub SaveDataMap()
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            DataMap_TB.AcceptChanges()
            DataMap_TB.WriteXml(_DMFullFileName)
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copies every listed rule file into iPath, then repoints the folder and group-file paths
    ''' there and writes the group table. File.Copy does not overwrite, so an existing target throws
    ''' before the paths change. _DMFullFileName still names the old file until a Read method runs.
    ''' </summary>
    Public Sub CopyDataMapFiles(ByVal iPath As String)
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim i As Integer
        Try
            For Each r As DataRow In DataMapFile_TB.Rows
                File.Copy(_FilePath & "\" & r.Item("FileName"), iPath & "\" & r.Item("FileName"))
            Next
            _FilePath = iPath
            _GroupFullFileName = _FilePath & "\DMGroups.xml"
            DataMapFile_TB.AcceptChanges()
            DataMapFile_TB.WriteXml(_GroupFullFileName)
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Throw ex
        End Try
        VelvoTix.CommonClasses.Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Commits and writes the group table to DMGroups.xml in the current folder, then logs and
    ''' rethrows any error.
    ''' </summary>
    Public Sub SaveDataMapFile()
        VelvoTix.CommonClasses.Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            DataMapFile_TB.AcceptChanges()
            DataMapFile_TB.WriteXml(_GroupFullFileName)
        Catch ex As Exception
            Logger.log.Error(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Throw ex
        End Try
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub


    ''' <summary>
    ''' id is a row index into the group table, not a GroupID. The rename is saved to disk
    ''' immediately.
    ''' </summary>
    Public Sub UpdateDescription(ByVal id As Integer, ByVal description As String)
        DataMapFile_TB(id).DisplayName = description
        SaveDataMapFile()
    End Sub

    ''' <summary>
    ''' Converts a legacy Autofill.xml in ipath into the current rule format and writes it to the
    ''' file named by group row 0. It returns True only when the conversion was written, so the
    ''' constructor knows not to create an empty file.
    ''' </summary>
    Private Function HasConversion(ByVal ipath As String) As Boolean
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod.Name)
        Dim FilePath As String = System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData).ToString).ToString
        Dim FullFileName As Object = ipath & "\Autofill.xml"
        'the old xml format does not match the new xml format, convert the old xml to the new format
        If File.Exists(FullFileName) Then
            Try
                'load in the old xml format
                Dim dsXMLSource As DataSet
                dsXMLSource = New DataSet
                dsXMLSource.ReadXml(FullFileName)
                Dim i As Integer = 0
                Dim memo As String
                'loop through the old xml format and make a new record
                For Each dr As DataRow In dsXMLSource.Tables(0).Rows
                    'reverse the comma rule so comma separated rules can be maintained
                    memo = dr.Item("memo").ToString.Replace("%", ",")

                    ' i.ToString numbers the converted rows 0, 1, 2 in source order. The rows go
                    ' into this instance's DataMap_TB, which the constructor has already created.
                    Me.DataMap_TB.AddDataMapsRow(memo, dr.Item("Payee").ToString, dr.Item("Account").ToString, dr.Item("TranClass").ToString, "", i.ToString, "", "", "False", "", "")
                    i += 1
                Next
                Me.DataMap_TB.AcceptChanges()

                'write the xml to the autofill file
                FullFileName = ipath & "\" + Me.DataMapFile_TB.Rows(0).Item("FileName")
                ' Row 0 of the group table is assumed here; if it is missing, the catch logs the
                ' error and the method returns False.
                _CurrentFileName = Me.DataMapFile_TB.Rows(0).Item("DisplayName")
                Me.DataMap_TB.AcceptChanges()
                Me.DataMap_TB.WriteXml(FullFileName)
                Logger.log.Info("Converted old DataMap File to new.")
                Return True
            Catch ex As Exception
                Logger.log.Error("Error converting old datamap file format to new. ", ex)
                Return False
            End Try
        Else
            Logger.log.Info("Old datamap file not found.")
            Return False
        End If
    End Function

End Class
