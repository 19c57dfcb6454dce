''' <summary>
''' The example's grid page: the grid, editors for the selected record built from its columns' extended
''' properties, the editors' values read back after a postback, a message line and a progress bar.
''' </summary>
Public Class DefaultPage
    Inherits GridPage

    Protected phBoxes As PlaceHolder
    Protected lblMessage As Label
    Protected lblValues As Label
    Protected Progress1 As SSProgressBar
    Protected hidCommon As HtmlInputHidden

    Protected ReadOnly m_aBoxes As New List(Of MyBox)

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        BuildBoxes(Nothing)
    End Sub

    ''' <summary>
    ''' One editor per column (the key aside), as the column's extended properties describe it, showing the record's
    ''' values. MyBox keeps most of its settings in fields, so its Init runs once on every request, before its
    ''' children are built.
    ''' </summary>
    Private Sub BuildBoxes(ByVal oRow As DataRow)
        phBoxes.Controls.Clear()
        m_aBoxes.Clear()
        For Each oColumn As DataColumn In Service.Store.Tables(Grid1.DbTable).Columns
            If oColumn.ColumnName = "ID" Then Continue For
            Dim oProps As PropertyCollection = oColumn.ExtendedProperties
            Dim oBox As New MyBox()
            ' Added first, so that what Init gives its children is kept in the view state.
            phBoxes.Controls.Add(oBox)
            oBox.Init(Grid1.DbTable, oColumn.ColumnName, oColumn.DataType.Name, 0, oColumn.Caption, "Arial", 10, False,
                      CStr(oProps("Format")), oProps("Confidential") = "1", CStr(oProps("Lookups")), CStr(oProps("LookupsTable")),
                      CStr(oProps("LookupsTableField")), False, False, CStr(oProps("MultipleCheckDelim")),
                      If(oRow Is Nothing, Nothing, oRow(oColumn)), False, False, CInt(Val(oProps("LinkButton"))),
                      oProps("ShowDescription") = "1", CStr(oProps("Description")), False, Nothing, False, oProps("WrapText") = "1")
            oBox.MainControlWidth = 250
            oBox.LabelCssClass = "CLabel"
            If oProps.Contains("EditMask") Then oBox.EditMask = CStr(oProps("EditMask"))
            If oProps.Contains("DefaultValueDef") Then oBox.DefaultValueDef = CStr(oProps("DefaultValueDef"))
            If oProps.Contains("ControlLeft") Then
                oBox.ControlLeft = CStr(oProps("ControlLeft"))
                oBox.ControlTop = CStr(oProps("ControlTop"))
                oBox.ControlWidth = "260"
            End If
            m_aBoxes.Add(oBox)
        Next
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        ' After a postback the page shows what its editors read back; it saves nothing.
        lblValues.Text = ""
        If IsPostBack Then
            For Each oBox As MyBox In m_aBoxes
                Dim oValue As Object = oBox.Value
                lblValues.Text &= Server.HtmlEncode(Mid(oBox.ID, 4) & "=" & If(oValue Is Nothing, "(не изменено)",
                    If(TypeOf oValue Is HttpPostedFile, "файл " & CType(oValue, HttpPostedFile).FileName, CStr(oValue)))) & "<br />"
            Next
        End If
        Dim sKey As String = Grid1.KeyFieldValue
        Dim dtStore As DataTable = Service.Store.Tables(Grid1.DbTable)
        ' The editors show the selected record when the selection changes; otherwise they keep what was posted.
        If sKey <> CStr(ViewState("BoxKey")) Then
            ViewState("BoxKey") = sKey
            Dim aRows() As DataRow = If(IsNumeric(sKey), dtStore.Select("ID = " & CLng(sKey)), New DataRow() {})
            If aRows.Length > 0 Then BuildBoxes(aRows(0))
        End If
        lblMessage.Text = Server.HtmlEncode(CStr(Session("Message")))
        Session.Remove("Message")
        Progress1.Max = dtStore.Rows.Count
        Progress1.Value = If(dtStore.Columns.Contains("Paid"), dtStore.Select("Paid = true").Length, dtStore.Rows.Count)
    End Sub

End Class
