' Renders the grid's toolbar as HTML table cells. GetOneButtonHtmlLine turns one pipe-delimited
' button description into a CToolbarButton cell. Each cell's action is either a __doPostBack to
' this control's ID or a call to a named client-side function. Postback arguments name the action
' and often append the current KeyFieldValue, and ASP.NET passes them to this control's
' IPostBackEventHandler side, so renaming one changes what the server receives.
' GetDefaultToolbarHtml concatenates the cells for a fixed standard button set with numbered
' separators.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PSCommon.MDatasets
Imports PSCommon.MFiles
Imports PSCommon.MStrings

Partial Public Class MyDataGrid
    Inherits WebControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' Builds one toolbar cell from Command|Text|Hint|Image|Visible|Active|Type|Udb|UdbCommand.
    ''' Errors are skipped by On Error Resume Next, so a line with fewer than five fields leaves
    ''' bButtonVisible False and yields "".
    ''' </summary>
    Private Function GetOneButtonHtmlLine(ByVal sOneButtonLine As String, _
            Optional ByVal iToolbarCaptionsVisible As Integer = 0, _
            Optional ByVal bAddCr As Boolean = True) As String
        ' Later steps also run on after an error. A line with five to eight fields keeps
        ' bButtonActive False, so the button is drawn without a working link.
        On Error Resume Next
        If sOneButtonLine = "" Then Return ""

        Dim asLine() As String
        Dim sLine As String = ""
        Dim bButtonVisible, bButtonActive As Boolean
        Dim sUdbDynamicClientScript As String
        Dim sUdbButtonImageFile As String
        Dim sLine2 As String
        Dim sClientScript As String
        Dim sButtonImage As String
        Dim sButtonCommand, sButtonText, sButtonHint, sButtonType As String
        Dim sUdb, sUdbCommand As String
        Dim sSubTables As String

        sClientScript = ""
        ' SubTables is read once here and only decides, in the UDB branch, whether angle-bracket
        ' placeholders get filled.
        sSubTables = SubTables

        ' For example, "Edit||Изменить|EDIT|1|1|||" splits into nine fields: command Edit, empty
        ' text, hint, image EDIT, visible 1, active 1, and empty Type, Udb and UdbCommand.
        asLine = Split(sOneButtonLine, "|")
        ' Upper-casing makes command matching case-insensitive, so "Add" matches "ADD". The image
        ' field is not upper-cased; it is proper-cased later.
        sButtonCommand = UCase(asLine(0))
        sButtonText = asLine(1)
        sButtonHint = asLine(2)
        sButtonImage = asLine(3)
        ' Val gives 0 for "0" or an empty field, which converts to False; any nonzero number
        ' converts to True.
        bButtonVisible = Val(asLine(4))
        bButtonActive = Val(asLine(5))
        sButtonType = asLine(6)
        sUdb = asLine(7)
        sUdbCommand = asLine(8)

        ' Invisible buttons, separators included, are dropped before any command handling.
        If Not bButtonVisible Then Return ""

        If sButtonCommand Like "UDB*" Then
            ' Double quotes are stripped because sUdb is later placed inside the double-quoted
            ' onclick attribute.
            If Contains(sUdb, """") Then
                sUdb = Replace(sUdb, """", "")
            End If
        End If

        ' Like matches the numbered separators, e.g. "SEPARATOR3". The empty cell is returned
        ' without the trailing vbCr, whatever bAddCr is.
        If sButtonCommand Like "SEPARATOR*" Then
            Return "<td></td>"
        ElseIf sButtonCommand = "CHOOSE" Then
            ' Any caption is cleared, so Choose always renders as an image only.
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Choose')"">"
            sButtonText = ""
        ElseIf sButtonCommand = "ADD" Or sButtonCommand = "APPEND" Then
            ' With a caption, the text is padded, the link gets an inline style, and the caption
            ' mode is forced to 2. This overrides the caller's argument, so the cell is nowrap and
            ' the caption is written unpadded.
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Add')"">"
            If sButtonText > "" Then
                sButtonText = "&nbsp;" & sButtonText & "&nbsp;"
                sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Add')"" style=""Font: normal Arial 8pt; text-decoration: none;"">"
                iToolbarCaptionsVisible = 2
            End If
        ElseIf sButtonCommand = "EDIT" Then
            ' The argument carries the current key, e.g. KeyFieldValue 42 posts "Edit_42".
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Edit_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "DUPLICATE" Then
            ' These commands call client functions by name instead of posting back. The page must
            ' define Duplicate, Delete, DeleteAll, DeleteFilter, DeleteFilters and the Move
            ' functions for the click to work.
            sClientScript = "<a href=""javascript: //"" onclick=""Duplicate()"">"
        ElseIf sButtonCommand = "DELETE" Then
            sClientScript = "<a href=""javascript: //"" onclick=""Delete()"">"
        ElseIf sButtonCommand = "DELETEALL" Then
            sClientScript = "<a href=""javascript: //"" onclick=""DeleteAll()"">"
        ElseIf sButtonCommand = "ADDFILTER" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','AddFilter')"">"
            ' AddFilter always shows the AddFilter image, whatever the Image field says.
            sButtonImage = "AddFilter"
        ElseIf sButtonCommand = "DELETEFILTER" Then
            sClientScript = "<a href=""javascript: //"" onclick=""DeleteFilter(1)"">"
        ElseIf sButtonCommand = "DELETEFILTERS" Then
            sClientScript = "<a href=""javascript: //"" onclick=""DeleteFilters()"">"
        ElseIf sButtonCommand = "CHECKFILTERS" Then
            ' No client script is set for these commands, so the check before the cell is built
            ' returns "" and they never render.
            bButtonActive = False
        ElseIf sButtonCommand = "UNCHECKFILTERS" Then
            bButtonActive = False
        ElseIf sButtonCommand = "LOADFILTERS" Then
            bButtonActive = False
        ElseIf sButtonCommand = "SAVEFILTERS" Then
            bButtonActive = False
        ElseIf sButtonCommand = "REFRESH" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Refresh')"">"
            ' An empty caption falls back to APPLY_FILTERS_WORD. If that word is non-empty,
            ' Refresh is padded and forced into caption mode 2 like Add.
            If sButtonText = "" Then sButtonText = APPLY_FILTERS_WORD
            If sButtonText > "" Then
                sButtonText = "&nbsp;" & sButtonText & "&nbsp;"
                sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Refresh')"" style=""Font: normal Arial 8pt; text-decoration: none;"">"
                iToolbarCaptionsVisible = 2
            End If
        ElseIf sButtonCommand = "TREEVISIBLE" Then

        ElseIf sButtonCommand = "FILTERSVISIBLE" Then

        ElseIf sButtonCommand = "SQLVISIBLE" Then

        ElseIf sButtonCommand = "FIND" Then

        ElseIf sButtonCommand = "PRINT" Then

        ElseIf sButtonCommand = "PREVIEW" Then

        ElseIf sButtonCommand = "NEWWORDDOC" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','NewWordDoc_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "NEWEXCELDOC" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','NewExcelDoc_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "EXPORTTOWORD" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','ExportToWord_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "EXPORTTOEXCEL" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','ExportToExcel_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "EXPORTTOCSV" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','ExportToCsv_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "EXPORTTORTF" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','ExportToRtf_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "EXPORTTOHTML" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','ExportToHtml_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "DOCUMENTSPACKET" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','DocumentsPacket_" & KeyFieldValue & "')"">"
        ElseIf sButtonCommand = "CHART" Then

        ElseIf sButtonCommand = "ADDFIELD" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','AddField')"">"
        ElseIf sButtonCommand = "DELETEFIELD" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','DeleteField')"">"
        ElseIf sButtonCommand = "FIELDPROP" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','FieldProp')"">"
        ElseIf sButtonCommand = "TABLEPROP" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','TableProp')"">"
        ElseIf sButtonCommand = "SETFIELDS" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','SetFields')"">"
        ElseIf sButtonCommand = "TRIGGERS" Then
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack('" & ID & "','Triggers')"">"
        ElseIf sButtonCommand = "MOVEFIRST" Then
            sClientScript = "<a href=""javascript: //"" onclick=""MoveFirst()"">"
        ElseIf sButtonCommand = "MOVEPREVIOUS" Then
            sClientScript = "<a href=""javascript: //"" onclick=""MovePrevious()"">"
        ElseIf sButtonCommand = "MOVENEXT" Then
            sClientScript = "<a href=""javascript: //"" onclick=""MoveNext()"">"
        ElseIf sButtonCommand = "MOVELAST" Then
            sClientScript = "<a href=""javascript: //"" onclick=""MoveLast()"">"

        ElseIf sButtonCommand Like "UDB*" Then
            ' Apostrophes become Chr(145) because sUdb is embedded in a single-quoted JavaScript
            ' string in the __doPostBack call.
            If Contains(sUdb, "'") Then
                sUdb = Replace(sUdb, "'", Chr(145))
            End If
            If bButtonVisible Then

                If BookmarksInAnglesExist(sUdb, "<", ">") Then
                    ' Substitution runs only when SubTables is non-empty. Otherwise angle-bracket
                    ' tokens stay in the argument as literal text.
                    If sSubTables > "" Then

                        'если toolbar-кнопка отображается верху таблицы и включены подстановки в угловых скобках,
                        'то подстановка табличных переменных данными 
                        sLine2 = ReplaceSomethingInAngles(sUdb, DataSourceTable, "NULL", "", "")
                        ' The record's values put in here are cleaned as the line was above.
                        sUdb = HttpUtility.HtmlAttributeEncode(Replace(Replace(sLine2, """", ""), "'", Chr(145)))
                    End If
                End If
            End If

            ' With type X, Udb "Run" and key 7, the postback arguments become 'ID','UDB_X_Run_7'.
            sUdbDynamicClientScript = "'" & ID & "','" & "UDB_" & sButtonType & "_" & sUdb & "_" & KeyFieldValue & "'"
            sClientScript = "<a href=""javascript: //"" onclick=""__doPostBack(" & sUdbDynamicClientScript & ")"">"
            If sButtonImage > "" Then
                ' The existence check uses the AppFolder session path on disk, while the img tag
                ' below uses the relative URL Images/. Both rely on the same proper-cased name. A
                ' missing file or empty image field falls back to Settings.
                sUdbButtonImageFile = HttpContext.Current.Session("AppFolder") & "\Images\" & StrConv(sButtonImage, vbProperCase) & ".gif"
                'если файл картинки не найден, то покажем обычный Settings
                If Not FileExists(sUdbButtonImageFile) Then
                    sButtonImage = "Settings"
                End If
            End If
            If sButtonImage = "" Then
                sButtonImage = "Settings"
            End If
        End If

        ' Commands that set no script produce no cell and return "". These include the empty
        ' branches (TREEVISIBLE, CHART and others), the four filter-state commands and any
        ' unrecognised command.
        If sClientScript > "" Then

            ' An inactive button still renders its image and caption, but without the opening
            ' anchor, so it has no click action.
            If Not bButtonActive Then
                sClientScript = ""
            End If

            sLine = "<td class=""CToolbarButton"""
            If sButtonText > "" Then
                ' Mode 2 captions sit beside the image, so nowrap keeps them on one line with it.
                If iToolbarCaptionsVisible = 2 Then
                    sLine = sLine & " style=""white-space:nowrap;"""
                End If
            End If
            sLine = sLine & ">" & sClientScript

            ' The Image field names the image, proper-cased, so "ADD" renders Images/Add.gif.
            sLine = sLine & "<img src=""Images/" & StrConv(sButtonImage, vbProperCase) & ".gif"" title=""" & sButtonHint & """ alt="""" border=""0"" />"

            If sButtonText > "" Then
                If iToolbarCaptionsVisible = 1 Then
                    ' In mode 1, captions of three characters or fewer are padded with &nbsp; on
                    ' both sides, so "OK" becomes "&nbsp;OK&nbsp;".
                    sLine = sLine + ("<span class=""CToolbarButtonCaption"">" & IIf(Len(sButtonText) <= 3, "&nbsp;" & sButtonText & "&nbsp;", sButtonText) & "</span>")
                ElseIf iToolbarCaptionsVisible = 2 Then
                    ' Mode 2 writes the caption as is; Add and Refresh have already padded theirs.
                    sLine = sLine & "<span class=""CToolbarButtonCaption"">" & sButtonText & "</span>"
                Else
                    If UCase(sButtonCommand) = "APPEND" Then
                        If bButtonVisible Then
                            sLine = "<td class=""CToolbarButton"" style=""white-space:nowrap;"">"
                            sLine2 = sClientScript
                            sLine2 = ReplaceEndSubstr(sLine2, True, ">", " style=""text-decoration: none;"">")
                            sLine = sLine & sLine2
                            sLine = sLine & "<img src=""Images/" & "Add.gif"" title="""" alt="""" border=""0"" />"
                            sLine = sLine & "<span class=""CToolbarButtonCaption"">" & "&nbsp;" & sButtonText & "</span>"
                            Return sLine
                        Else
                            Return ""
                        End If
                    End If
                End If
            End If

            ' The anchor and cell are closed here for every rendered button except the early
            ' returns.
            sLine = sLine & "</a>"
            sLine = sLine & "</td>"
            ' The carriage return only separates cells in the generated markup; passing bAddCr
            ' False keeps the cells on one line.
            sLine = sLine + IIf(bAddCr, vbCr, "")
        End If

        ' sLine is still "" when no client script was chosen.
        Return sLine
    End Function

    ''' <summary>
    ''' Builds the standard toolbar by feeding fixed nine-field lines to GetOneButtonHtmlLine with
    ''' caption mode 0. Only buttons whose command forces mode 2 show captions here: Add with its
    ''' text and Refresh with APPLY_FILTERS_WORD.
    ''' </summary>
    Private Function GetDefaultToolbarHtml() As String
        Dim sToolbarHtml As String = ""
        Dim k As Integer

        ' Add is the only default button given a caption, and the ADD branch then renders it in
        ' mode 2.
        sToolbarHtml += GetOneButtonHtmlLine("Add|ДОБАВИТЬ|Добавить|ADD|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("Edit||Изменить|EDIT|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("Duplicate||Дублировать|DUPLICATE|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("Delete||Удалить|DELETE|1|1|||")
        ' DeleteAll has visible 0, so it yields "" and is absent from the default toolbar; the
        ' same holds for DeleteField below.
        sToolbarHtml += GetOneButtonHtmlLine("DeleteAll||Удалить все|DELETEALL|0|0|||")

        ' k numbers the separators SEPARATOR1 to SEPARATOR4. Only the SEPARATOR prefix matters for
        ' matching, so the number does not change the output.
        k += 1
        sToolbarHtml += GetOneButtonHtmlLine("SEPARATOR" & k & "||||1|1|||")

        sToolbarHtml += GetOneButtonHtmlLine("AddFilter||Добавить фильтр|ADDFILTER|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("DeleteFilter||Удалить фильтр|DELETEFILTER|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("DeleteFilters||Удалить все фильтры|DELETEFILTERS|1|1|||")
        ' Refresh has an empty caption field, so its text comes from APPLY_FILTERS_WORD.
        sToolbarHtml += GetOneButtonHtmlLine("Refresh||Обновить|REFRESH|1|1|||")

        k += 1
        sToolbarHtml += GetOneButtonHtmlLine("SEPARATOR" & k & "||||1|1|||")

        sToolbarHtml += GetOneButtonHtmlLine("NewWordDoc||Новый документ Word по шаблону|NEWWORDDOC|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("NewExcelDoc||Новый документ Excel по шаблону|NEWEXCELDOC|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("ExportToWord||Экспорт таблицы в Word|EXPORTTOWORD|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("ExportToExcel||Экспорт таблицы в Excel|EXPORTTOEXCEL|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("ExportToCsv||Экспорт в текстовый формат CSV|EXPORTTOCSV|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("ExportToRtf||Экспорт в RTF|EXPORTTORTF|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("ExportToHtml||Экспорт в HTML|EXPORTTOHTML|1|1|||")

        k += 1
        sToolbarHtml += GetOneButtonHtmlLine("SEPARATOR" & k & "||||1|1|||")

        sToolbarHtml += GetOneButtonHtmlLine("AddField||Добавить поле в таблицу|ADDFIELD|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("DeleteField||Удалить поле|DELETEFIELD|0|0|||")
        sToolbarHtml += GetOneButtonHtmlLine("FieldProp||Свойства поля|FIELDPROP|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("TableProp||Свойства таблицы|TABLEPROP|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("SetFields||Настройка полей|SETFIELDS|1|1|||")

        k += 1
        sToolbarHtml += GetOneButtonHtmlLine("SEPARATOR" & k & "||||1|1|||")

        ' The navigation buttons run client functions and post nothing back themselves.
        sToolbarHtml += GetOneButtonHtmlLine("MoveFirst||Первая запись|MOVEFIRST|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("MovePrevious||Предыдущая запись|MOVEPREVIOUS|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("MoveNext||Следующая запись|MOVENEXT|1|1|||")
        sToolbarHtml += GetOneButtonHtmlLine("MoveLast||Последняя запись|MOVELAST|1|1|||")

        Return sToolbarHtml
    End Function

End Class
