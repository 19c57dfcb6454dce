' Stand-in for the host application's data service, the object the grid finds in Application("WS").
' It holds the example's data in one DataSet and changes it there, so that the next requery shows the change;
' it runs a user-defined button's SQL in its plainest form, UPDATE <table> SET <field> = <value>[, ...] WHERE <condition>.
Public Class DataService

    Private ReadOnly m_dsStore As DataSet
    Private ReadOnly m_sMailFolder As String

    ''' <param name="sMailFolder">The pickup folder that sent mail is written to.</param>
    Public Sub New(ByVal dsStore As DataSet, ByVal sMailFolder As String)
        m_dsStore = dsStore
        m_sMailFolder = sMailFolder
    End Sub

    ''' <summary>The store itself; the host reads its tables to answer the grid's ReQuery.</summary>
    Public ReadOnly Property Store() As DataSet
        Get
            Return m_dsStore
        End Get
    End Property

    Public Function DeleteRecord(ByVal sTable As String, ByVal sKeyField As String, ByVal sKeyValue As String) As Integer
        SyncLock m_dsStore
            Dim oRow As DataRow = FindRow(sTable, sKeyField, sKeyValue)
            If oRow Is Nothing Then Return 0
            m_dsStore.Tables(sTable).Rows.Remove(oRow)
            Return 1
        End SyncLock
    End Function

    ''' <summary>Copies a record under the next free key and returns that key.</summary>
    Public Function Duplicate(ByVal sTable As String, ByVal sKeyField As String, ByVal sKeyValue As String, ByVal sUserIdOrRole As String) As String
        SyncLock m_dsStore
            Dim oRow As DataRow = FindRow(sTable, sKeyField, sKeyValue)
            If oRow Is Nothing Then Return ""
            Dim dt As DataTable = oRow.Table
            Dim oCopy As DataRow = dt.NewRow()
            oCopy.ItemArray = oRow.ItemArray
            Dim iNewKey As Integer = CInt(dt.Compute("MAX(" & sKeyField & ")", "")) + 1
            oCopy(sKeyField) = iNewKey
            dt.Rows.Add(oCopy)
            Return CStr(iNewKey)
        End SyncLock
    End Function

    ''' <summary>Deletes the rows that the condition selects; an empty condition selects all rows.</summary>
    Public Function DeleteRecords(ByVal sTable As String, ByVal sWhere As String) As Integer
        SyncLock m_dsStore
            Dim aRows() As DataRow = m_dsStore.Tables(sTable).Select(If(sWhere, ""))
            For Each oRow As DataRow In aRows
                oRow.Table.Rows.Remove(oRow)
            Next
            Return aRows.Length
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs "UPDATE table SET field = value[, ...] WHERE condition" on the store: a value is a quoted text ('' for an
    ''' apostrophe) or a plain literal, the condition a DataTable filter expression. Returns how many rows it changed.
    ''' </summary>
    Public Function ExecuteSQL(ByVal sSQL As String) As Integer
        Dim oStatement As Match = Regex.Match(sSQL, "^\s*UPDATE\s+\[?(\w+)\]?\s+SET\s+(.+?)\s+WHERE\s+(.+?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not oStatement.Success Then Throw New NotSupportedException("Only UPDATE ... SET ... WHERE ... is run here: " & sSQL)
        Dim oAssignments As MatchCollection = Regex.Matches(oStatement.Groups(2).Value, "\[?(\w+)\]?\s*=\s*('(?:[^']|'')*'|[^,]+?)\s*(?:,|$)")
        SyncLock m_dsStore
            Dim aRows() As DataRow = m_dsStore.Tables(oStatement.Groups(1).Value).Select(oStatement.Groups(3).Value)
            For Each oRow As DataRow In aRows
                For Each oAssignment As Match In oAssignments
                    Dim sValue As String = oAssignment.Groups(2).Value
                    If sValue.StartsWith("'") Then sValue = Replace(Mid(sValue, 2, Len(sValue) - 2), "''", "'")
                    oRow(oAssignment.Groups(1).Value) = sValue
                Next
            Next
            Return aRows.Length
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends the mail a button describes ("To:=a@x.ru; b@x.ru, Subject:=..., Body:=..."), one message per
    ''' address, into the pickup folder. Returns "count|addresses".
    ''' </summary>
    Public Function ParseEmailInfoAndSend(ByVal sInfo As String, ByVal sUserID As String) As String
        Dim oParts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each oMatch As Match In Regex.Matches(sInfo, "(\w+):=(.*?)(?=,\s*\w+:=|$)", RegexOptions.Singleline)
            oParts(oMatch.Groups(1).Value) = Trim(oMatch.Groups(2).Value)
        Next
        If Not oParts.ContainsKey("To") Then Return "0|"
        IO.Directory.CreateDirectory(m_sMailFolder)
        Dim aSent As New List(Of String)
        Dim oClient As New SmtpClient()
        oClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
        oClient.PickupDirectoryLocation = m_sMailFolder
        For Each sAddress As String In Split(oParts("To"), ";")
            If Trim(sAddress) = "" Then Continue For
            Using oMessage As New MailMessage(If(oParts.ContainsKey("From"), oParts("From"), "user" & sUserID & "@localhost"), Trim(sAddress))
                oMessage.Subject = If(oParts.ContainsKey("Subject"), oParts("Subject"), "")
                oMessage.Body = If(oParts.ContainsKey("Body"), oParts("Body"), "")
                oClient.Send(oMessage)
            End Using
            aSent.Add(Trim(sAddress))
        Next
        Return aSent.Count & "|" & Join(aSent.ToArray(), "; ")
    End Function

    ''' <summary>
    ''' Makes a document from an RTF template: each bookmark "(Field)" in angle brackets takes the record's value.
    ''' With sSaveFileNameInField the new file's name is kept in that field of the record. Returns the new file's path.
    ''' </summary>
    Public Function ExportToRtf(ByVal sUserID As String, ByVal sTable As String, ByVal sKeyValue As String, ByVal sTemplate As String,
                                ByVal sNewDocument As String, ByVal bCreateDocument As Boolean, ByVal bBatchProcessing As Boolean,
                                ByVal bOpen As Boolean, ByVal sSaveFileNameInField As String) As String
        SyncLock m_dsStore
            Dim oRow As DataRow = FindRow(sTable, "ID", sKeyValue)
            If oRow Is Nothing Then Return ""
            Dim sText As String = IO.File.ReadAllText(sTemplate)
            For Each oColumn As DataColumn In oRow.Table.Columns
                sText = Replace(sText, "<" & oColumn.ColumnName & ">", CStr(If(IsDBNull(oRow(oColumn)), "", oRow(oColumn))))
            Next
            If bCreateDocument Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sNewDocument))
                IO.File.WriteAllText(sNewDocument, sText)
            End If
            If sSaveFileNameInField > "" AndAlso oRow.Table.Columns.Contains(sSaveFileNameInField) Then
                oRow(sSaveFileNameInField) = IO.Path.GetFileName(sNewDocument)
            End If
            Return sNewDocument
        End SyncLock
    End Function

    Private Function FindRow(ByVal sTable As String, ByVal sKeyField As String, ByVal sKeyValue As String) As DataRow
        Dim dt As DataTable = m_dsStore.Tables(sTable)
        If dt Is Nothing OrElse Not IsNumeric(sKeyValue) Then Return Nothing
        Dim aRows() As DataRow = dt.Select(sKeyField & " = " & CLng(sKeyValue))
        If aRows.Length = 0 Then Return Nothing
        Return aRows(0)
    End Function

End Class
