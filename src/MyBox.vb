' Renders one database field as a caption plus an editing control chosen from the field's type,
' lookups and options: a text box, a multi-line text box, a drop-down, a check box list, a check
' box, a date text box, or a picture or file upload. Init must run first. It stores the field
' metadata, picks the control kind through GetMyBoxMainType, builds the child controls through
' EnsureChildControls, records the kind in ViewState, and then loads the initial value through the
' Value setter. Value reads and writes whichever child control is active, converting DBNull,
' dates, byte arrays and uploaded files. Render writes the caption, the control and an optional
' description as HTML, optionally inside an absolutely positioned block, and registers the
' client-side input filters. Clearing a picture or link in the browser appends "|field|" to the
' page's hidCommon hidden field, and the Value getter reads that marker back as an empty string.
#Region " Imports "

Imports PSCommon.MNumbers
Imports PSCommon.MList
Imports PSCommon.MStrings
Imports PSCommon.MApp
Imports PSCommon.MMisc
Imports PSCommon.MGuids
Imports PSCommon.MFiles
Imports PSCommon.MDateAndTime
Imports PSCommon.MConsts
Imports PSCommon.MSql
Imports PSCommon.MDatasets
Imports PSCommon.MSystemsX
Imports PSCommon.MSystems
Imports PSCommon.MLocalization
Imports PSCommon.MWeb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Drawing
Imports System.Math

#End Region

''' <summary>
''' A composite web control for a single field. Being an INamingContainer, the IDs of its children
''' are scoped under its own ID, which Init sets to "mbx" plus the field name.
''' </summary>
<DefaultProperty("Text"), ToolboxData("<{0}:MyBox runat=server></{0}:MyBox>")> _
Public Class MyBox
    Inherits WebControl
    Implements INamingContainer

#Region " Declarations "

    ''' <summary>
    ''' Only the child controls needed for the chosen kind are created in CreateChildControls, so
    ''' most of these fields stay Nothing for any given instance. Code that touches them must check
    ''' the kind first.
    ''' </summary>
    Private lblCaption As Label
    Private txtTextBox As TextBox
    Private cboDropDown As DropDownList
    Private lstListBox As CheckBoxList
    Private chkCheckBox As CheckBox
    Private cmdChoose As Button
    ''' <summary>
    ''' fupFile is used by both the Picture kind and the TextBox kind when m_iLinkButton is 1.
    ''' </summary>
    Private fupFile As FileUpload
    Private lnkHyperLink As HyperLink
    Private imgPicture As System.Web.UI.WebControls.Image

    ''' <summary>
    ''' The kind computed once in Init. CreateChildControls, the MainType setter and parts of Render
    ''' switch on this field, while MainType, MainControl and Value switch on the copy kept in
    ''' ViewState.
    ''' </summary>
    Private m_lMainType As Integer

    Private m_sDbTable As String
    Private m_sField As String
    Private m_sFieldType As String
    Private m_lFieldSize As Integer

    Private m_sFieldCaption As String
    Private m_sFormat As String
    Private m_sEditMask As String

    ''' <summary>
    ''' Stored by Init; nothing shown in this control reads it afterwards.
    ''' </summary>
    Private m_bConfidential As Boolean

    Private m_sLookups As String
    Private m_sLookupsTable As String
    Private m_sLookupsTableField As String
    ''' <summary>
    ''' The drop-down and sort flags are stored as given. m_bSortLookups is passed on to
    ''' FillComboByFullString when the list is filled.
    ''' </summary>
    Private m_bDropDownList As Boolean
    Private m_bSortLookups As Boolean
    ''' <summary>
    ''' Reset to False in Init and then possibly set by GetMyBoxMainType and by CreateChildControls.
    ''' When True, Render narrows the text box and writes a "..." button that opens the selection
    ''' window.
    ''' </summary>
    Private m_bChooseButton As Boolean
    ''' <summary>
    ''' When this is 1, a TextBox-kind field shows a hyperlink to a stored document plus a file
    ''' upload instead of a text box.
    ''' </summary>
    Private m_iLinkButton As Integer
    Private m_sDefaultValueDef As String
    Private m_bRequired As Boolean
    Private m_bNumericInline As Boolean
    Private m_bScalePictures As Boolean

    ''' <summary>
    ''' Keeps the raw value passed to Init; Init loads the control through the Value setter instead.
    ''' </summary>
    Private m_oInitValue As Object
    Private m_bOnlyView As Boolean
    Private m_bWrapText As Boolean

    ''' <summary>
    ''' A non-empty delimiter makes the field a CheckBoxList, and the same delimiter joins the
    ''' checked items when Value is read.
    ''' </summary>
    Private m_sMultipleCheckDelim As String

    Private m_sDescription As String
    Private m_bShowDescriptions As Boolean

#End Region

    ''
    '' ------------------------------------------- PUBLIC -------------------------------------------
    ''

#Region "Public"

    ''' <summary>
    ''' Must be called once before the control is used. The order inside matters: fields, then the
    ''' kind, then the child controls, then MainType (which fills any lists), then caption, value
    ''' and disabled state. Each of the later steps needs the objects created by an earlier one.
    ''' </summary>
    Public Sub Init(ByVal sDbTable As String, _
                    ByVal sField As String, _
                    ByVal sFieldType As String, _
                    ByVal lFieldSize As Integer, _
                    ByVal sFieldCaption As String, _
                    ByVal sCaptionFont As String, _
                    ByVal lCaptionFontSize As Integer, _
                    ByVal bCaptionFontUnderline As Boolean, _
                    ByVal sFormat As String, _
                    ByVal bConfidential As Boolean, _
                    Optional ByVal sLookups As String = "", _
                    Optional ByVal sLookupsTable As String = "", _
                    Optional ByVal sLookupsTableField As String = "", _
                    Optional ByVal bDropDownList As Boolean = False, _
                    Optional ByVal bSortLookups As Boolean = False, _
                    Optional ByVal sMultipleCheckDelim As String = "", _
                    Optional ByVal oValue As Object = Nothing, _
                    Optional ByVal bNumericInline As Boolean = False, _
                    Optional ByVal bLabelsWrapText As Boolean = False, _
                    Optional ByVal iLinkButton As Integer = 0, _
                    Optional ByVal bShowDescriptions As Boolean = False, _
                    Optional ByVal sDescription As String = "", _
                    Optional ByVal bScalePictures As Boolean = False, _
                    Optional ByVal frmDet As Object = Nothing, _
                    Optional ByVal bOnlyView As Boolean = False, _
                    Optional ByVal bWrapText As Boolean = False)

        ' Any runtime error in a statement below is skipped and execution continues with the next
        ' statement. A value that fails to convert therefore leaves the control empty instead of
        ' stopping Init.
        On Error Resume Next


        ' The control ID is derived from the field name, so two boxes for the same field on one
        ' page would get the same ID. The choose-button script later passes this ID as the target.
        Me.ID = "mbx" & sField

        m_sDbTable = sDbTable
        m_sField = sField
        m_sFieldType = sFieldType
        m_lFieldSize = lFieldSize

        m_sFieldCaption = sFieldCaption
        m_sFormat = sFormat

        m_bConfidential = bConfidential

        m_sLookups = sLookups
        m_sLookupsTable = sLookupsTable
        m_sLookupsTableField = sLookupsTableField
        m_bDropDownList = bDropDownList
        m_bSortLookups = bSortLookups
        m_bOnlyView = bOnlyView
        m_bWrapText = bWrapText
        m_bChooseButton = False

        m_bNumericInline = bNumericInline

        m_iLinkButton = iLinkButton
        m_bScalePictures = bScalePictures

        ' In a Like pattern "." is literal and "*" matches anything, so any table or field name
        ' that begins with a dot, such as ".Users", is blanked.
        If m_sLookupsTable Like ".*" Then m_sLookupsTable = ""
        If m_sLookupsTableField Like ".*" Then m_sLookupsTableField = ""

        m_sMultipleCheckDelim = sMultipleCheckDelim

        m_oInitValue = oValue

        ' The kind must be known before EnsureChildControls, because CreateChildControls reads
        ' m_lMainType to decide which child controls to build. The field size argument is passed
        ' as 0.
        m_lMainType = GetMyBoxMainType(m_bOnlyView, m_sField, sFieldType, 0, sMultipleCheckDelim, sLookups, m_sLookupsTable)

        Me.EnsureChildControls()

        ' Writing MainType stores the kind in ViewState, which MainControl and Value read. For
        ' drop-downs and check box lists, the setter also fills the items from m_sLookups before
        ' the value is selected below.
        Me.MainType = m_lMainType

        Me.Caption = sFieldCaption

        ' Each font setting is applied only when supplied, so an empty font name or a size of 0
        ' keeps the label's defaults. An underlined caption is also made bold.
        If sCaptionFont > "" Then lblCaption.Font.Name = sCaptionFont
        If lCaptionFontSize > 0 Then lblCaption.Font.Size = lCaptionFontSize
        lblCaption.Font.Underline = bCaptionFontUnderline
        If bCaptionFontUnderline Then lblCaption.Font.Bold = True

        ' Without a format the value goes straight to the Value setter. With a format it is first
        ' converted by field type, and a blank numeric or Boolean value is skipped entirely,
        ' leaving the control empty.
        If m_sFormat = "" Then
            Value = oValue
        Else
            Select Case m_sFieldType
                Case "String"
                    Value = oValue
                ' For example, an Int32 field with a format and the value "42" is passed through
                ' MyCInt before reaching the setter. Field types not listed in this Select are
                ' never assigned a value.
                Case "Int16", "Int32", "Int64", "Integer", "Long", "BigInt", "SmallInt", "TinyInt"
                    If GetValid(oValue) > "" Then
                        Value = MyCInt(oValue)
                    End If
                Case "Double", "Single", "Currency", "Decimal", "Numeric"
                    If GetValid(oValue) > "" Then
                        Value = MyCDbl(oValue)
                    End If
                Case "Boolean"
                    If GetValid(oValue) > "" Then
                        Value = oValue
                    End If
                ' Dates are only loaded when IsDate accepts them. They are formatted with the
                ' field's format after TranslateFormatInEng has converted it.
                Case "DateTime", "Date", "DBTimeStamp"
                    If IsDate(oValue) Then
                        Value = Format(CDate(oValue), TranslateFormatInEng(m_sFormat))
                    End If
                Case Else
            End Select
        End If

        ' Calculated fields get a fixed background colour and are disabled when they render as a
        ' text box, a multi-line text box or a check box. Pictures, drop-downs and dates are left
        ' editable.
        If IsCalcField(Me.m_sField) Then
            Select Case m_lMainType
                Case enMainType.Picture
                Case enMainType.TextBox
                    txtTextBox.BackColor = ColorTranslator.FromWin32(&HD4FFFF)
                    txtTextBox.Enabled = False
                Case enMainType.MultilinedTextBox
                    txtTextBox.BackColor = ColorTranslator.FromWin32(&HD4FFFF)
                    txtTextBox.Enabled = False
                Case enMainType.CheckBox
                    chkCheckBox.BackColor = ColorTranslator.FromWin32(&HD4FFFF)
                    chkCheckBox.Enabled = False
                Case enMainType.DateOrTime
                Case Else
            End Select
        End If

        ' The description is either written under the control by Render, when bShowDescriptions is
        ' set, or shown as the caption's tooltip, but never both.
        m_bShowDescriptions = bShowDescriptions
        m_sDescription = sDescription
        If Trim(sDescription) > "" Then
            If Not m_bShowDescriptions Then
                lblCaption.ToolTip = Trim(sDescription)
            End If
        End If

        ' MainControl is late-bound (Object), so this sets Enabled on whichever control is active.
        ' In view-only mode CreateChildControls also skips the choose button.
        If bOnlyView Then
            Me.MainControl.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Fills the check box list from the lookups string. It returns whatever FillComboByFullString
    ''' returns, or the Integer default 0 when m_sLookups is empty, in which case the list is left
    ''' untouched.
    ''' </summary>
    Public Function FillCheckedListBox() As Integer

        If m_sLookups > "" Then

            FillCheckedListBox = FillComboByFullString(lstListBox, m_sLookups, , , , m_bSortLookups)

        End If


    End Function


#Region "Properties"

    Public Property Lookups() As String
        Get

            Return m_sLookups

        End Get
        Set(ByVal Value As String)

            m_sLookups = Value

        End Set
    End Property

    Public Property LookupsTable() As String
        Get

            Return m_sLookupsTable

        End Get
        Set(ByVal Value As String)

            m_sLookupsTable = Value

        End Set
    End Property

    Public Property LookupsTableField() As String
        Get

            Return m_sLookupsTableField

        End Get
        Set(ByVal Value As String)

            m_sLookupsTableField = Value

        End Set
    End Property

    ''' <summary>
    ''' Setting this writes HTML attributes on the active control. It therefore needs Init to have
    ''' run first, otherwise MainControl is Nothing.
    ''' </summary>
    Public Property DefaultValueDef() As String
        Get

            Return m_sDefaultValueDef

        End Get
        Set(ByVal Value As String)

            m_sDefaultValueDef = Value
            ' The default is carried to the browser as a custom attribute, and the focus handler
            ' calls the page script CheckDefaultValue with the element.
            MainControl.Attributes.Add("DefaultValueDef", Value)
            MainControl.Attributes.Add("onfocus", "CheckDefaultValue(this);")

        End Set
    End Property

    ''' <summary>
    ''' Only stored here; nothing in this control reads it.
    ''' </summary>
    Public Property Required() As Boolean
        Get

            Return m_bRequired

        End Get
        Set(ByVal Value As Boolean)

            m_bRequired = Value

        End Set
    End Property

    ''' <summary>
    ''' This is the same format field that Init uses for conversion and that the DateOrTime getter
    ''' uses for trimming, so changing it after Init affects how later values are read.
    ''' </summary>
    Public Property NumberFormat() As String
        Get

            Return m_sFormat

        End Get
        Set(ByVal Value As String)

            m_sFormat = Value

        End Set
    End Property

    ''' <summary>
    ''' Like DefaultValueDef, this needs the active control to exist. It sets a tooltip showing the
    ''' mask, and on blur it calls the page script CheckEditMask.
    ''' </summary>
    Public Property EditMask() As String
        Get

            Return m_sEditMask

        End Get
        Set(ByVal Value As String)

            m_sEditMask = Value
            MainControl.ToolTip = "Маска ввода: " & m_sEditMask
            MainControl.Attributes.Add("onblur", "CheckEditMask(this);")

        End Set
    End Property


    Public Property Description() As String
        Get

            Return m_sDescription

        End Get
        Set(ByVal Value As String)

            m_sDescription = Value

        End Set
    End Property

#End Region

#End Region

    ''
    '' ------------------------------------------- PROTECTED -------------------------------------------
    ''

#Region "Protected"

    ''' <summary>
    ''' The Command event is raised from OnCommand with the drop-down as the sender, and the same
    ''' arguments are then bubbled up to the parent controls.
    ''' </summary>
    Public Event Command As CommandEventHandler
    Protected Overridable Sub OnCommand(ByVal e As CommandEventArgs)

        RaiseEvent Command(cboDropDown, e)
        Me.RaiseBubbleEvent(cboDropDown, e)

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The integer values are what ViewState and m_lMainType hold. GetMyBoxMainType never returns
    ''' DateOrTime, so that kind only appears if a caller sets MainType to it directly.
    ''' </summary>
    Public Enum enMainType
        TextBox = 0
        MultilinedTextBox = 1
        DropDown = 2
        CheckBoxList = 3
        CheckBox = 4
        DateOrTime = 5
        Picture = 6
    End Enum

    Public ReadOnly Property LabelControl() As Label
        Get

            LabelControl = Me.lblCaption

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the label directly, so it needs the child controls to exist.
    ''' </summary>
    Public Property LabelCssClass() As String
        Get
            Return lblCaption.CssClass
        End Get
        Set(ByVal Value As String)
            lblCaption.CssClass = Value

        End Set
    End Property

    <Bindable(True), _
        DefaultValue("TextBox")> _
    Public Property MainType() As enMainType
        Get
            ' When nothing is stored yet, CInt of Nothing gives 0, so an uninitialised box reports
            ' TextBox.
            Return CInt(ViewState("MainType"))
        End Get
        Set(ByVal type As enMainType)

            ' The value is saved to ViewState, but the list filling below switches on m_lMainType,
            ' the kind computed in Init, not on the value just passed in.
            ViewState("MainType") = type
            Select Case m_lMainType
                Case enMainType.Picture
                Case enMainType.TextBox
                Case enMainType.MultilinedTextBox
                Case enMainType.DropDown
                    ' The drop-down is filled from m_sLookups every time MainType is set. This
                    ' happens before the Value setter selects an item in Init.
                    FillComboByFullString(cboDropDown, m_sLookups, , , , m_bSortLookups)
                Case enMainType.CheckBoxList
                    FillCheckedListBox()
                Case enMainType.CheckBox
                Case enMainType.DateOrTime
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Returns the child control that carries the field's value, typed as Object, so callers use
    ''' late binding. A TextBox-kind field with a link button returns the file upload, and an
    ''' unknown kind returns Nothing.
    ''' </summary>
    Public ReadOnly Property MainControl() As Object
        Get

            MainControl = Nothing
            Select Case Me.MainType
                Case enMainType.Picture
                    MainControl = Me.fupFile
                Case enMainType.TextBox
                    If m_iLinkButton = 1 Then
                        MainControl = Me.fupFile
                    Else
                        'Е теекст (TextBox - text);
                        MainControl = Me.txtTextBox
                    End If
                Case enMainType.MultilinedTextBox
                    MainControl = Me.txtTextBox
                Case enMainType.DropDown
                    MainControl = Me.cboDropDown
                Case enMainType.CheckBoxList
                    MainControl = Me.lstListBox
                Case enMainType.CheckBox
                    MainControl = Me.chkCheckBox
                Case enMainType.DateOrTime
                    MainControl = Me.txtTextBox
            End Select

        End Get
    End Property

    ''' <summary>
    ''' The width is stored in ViewState and applied to the active control. The drop-down is given 6
    ''' extra pixels, so a value of 200 becomes 206.
    ''' </summary>
    Public Property MainControlWidth() As Integer
        Get

            Return CInt(ViewState("MainControlWidth"))

        End Get
        Set(ByVal Value As Integer)

            ViewState("MainControlWidth") = Value

            If Me.MainType = enMainType.Picture Then
                Me.fupFile.Width = Unit.Pixel(Value)
            ElseIf Me.MainType = enMainType.DropDown Then
                MainControl.Width = Unit.Pixel(Value + 6)
            Else
                MainControl.Width = Unit.Pixel(Value)
            End If

            ' Link-button fields also size the upload, which for a TextBox kind is already the
            ' main control.
            If m_iLinkButton = 1 Then Me.fupFile.Width = Unit.Pixel(Value)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the value in the shape the caller expects to store: text, a 1/0 flag, a
    ''' delimited list, an uploaded file object, or "" when the user cleared the picture or link.
    ''' </summary>
    <Bindable(True), _
       Category("Appearance")> _
    Public Property Value() As Object
        Get

            ' Starts as Nothing, so a picture or link that was neither uploaded nor cleared
            ' reports Nothing. That is different from "", which means cleared.
            Value = Nothing
            Select Case Me.MainType
                Case enMainType.Picture
                    If Me.fupFile IsNot Nothing Then
                        ' A posted file with content wins. Only when there is none does the code
                        ' look for the clear marker that the clear link in Render appends to
                        ' hidCommon.
                        If Me.fupFile.PostedFile IsNot Nothing AndAlso Me.fupFile.PostedFile.ContentLength > 0 Then
                            Value = Me.fupFile.PostedFile
                        ElseIf Me.Page IsNot Nothing Then
                            Dim hidCommon As HtmlInputHidden = Me.Page.FindControl("hidCommon")
                            If hidCommon IsNot Nothing Then
                                ' For the field "Photo", a hidCommon value containing "|Photo|"
                                ' matches "*|Photo|*", and the picture is reported as "".
                                If hidCommon.Value Like "*|" & m_sField & "|*" Then
                                    Value = ""
                                End If
                            End If
                        End If
                    End If
                Case enMainType.TextBox
                    If m_iLinkButton = 1 Then
                        If Me.fupFile.PostedFile IsNot Nothing AndAlso Me.fupFile.PostedFile.ContentLength > 0 Then
                            Value = Me.fupFile.PostedFile
                        Else
                            ' Unlike the picture branch, this looks up hidCommon without first
                            ' checking that Page is set. If no clear marker is found, the current
                            ' link text is returned so an unchanged document keeps its value.
                            Dim hidCommon As HtmlInputHidden = Me.Page.FindControl("hidCommon")
                            If hidCommon IsNot Nothing AndAlso hidCommon.Value Like "*|" & m_sField & "|*" Then
                                Value = ""
                            ElseIf Me.lnkHyperLink.Text > "" Then
                                Value = Me.lnkHyperLink.Text
                            End If
                        End If
                    Else
                        'Е теекст (TextBox - text);
                        Value = Me.txtTextBox.Text
                    End If
                Case enMainType.MultilinedTextBox
                    Value = Me.txtTextBox.Text
                Case enMainType.DropDown
                    Value = Me.cboDropDown.Text
                Case enMainType.CheckBoxList
                    ' The checked items are joined by GetChecked with the delimiter given to Init.
                    Value = GetChecked(lstListBox, Me.m_sMultipleCheckDelim)
                Case enMainType.CheckBox
                    ' A check box reports 1 or 0 instead of True or False.
                    Value = IIf(Me.chkCheckBox.Checked, 1, 0)
                Case enMainType.DateOrTime
                    If Trim(Me.txtTextBox.Text) = "" Then
                        Value = ""
                    Else
                        Value = Me.txtTextBox.Text
                        ' In Like, "?" matches any single character, so any separator is accepted
                        ' but the format must have exactly this length. With "dd.mm.yyyy", a text
                        ' that also carries a time keeps only its first 10 characters, and with
                        ' "dd.mm.yy" it keeps the first 8.
                        If LCase(Me.m_sFormat) Like "dd?mm?yyyy" Then
                            Value = Left(Value, 10)
                        ElseIf LCase(Me.m_sFormat) Like "dd?mm?yy" Then
                            Value = Left(Value, 8)
                        ElseIf LCase(Me.m_sFormat) Like "hh?mm*" And Value Like "* *" Then
                            Value = AfterSubstrRev(Value, " ", , True)
                        End If
                    End If
            End Select


        End Get
        Set(ByVal Value As Object)

            ' The runtime type name is taken before any conversion. It is used to turn DBNull into
            ' "" for String fields, so those never reach the controls as DBNull.
            Dim sType As String = TypeName(Value)

            If Me.m_sFieldType = "String" And sType = "DBNull" Then Value = ""

            '' Classic datatype conversion.
            Select Case Me.MainType
                Case enMainType.TextBox
                    If m_iLinkButton = 1 Then
                        ' For a link-button field, the stored value is treated as a document path.
                        ' The hyperlink target is built from it, the session's DocumentsFolder and
                        ' the current request URL, and only the short file name is shown as the
                        ' link text.
                        Dim sUrl As String = TranslateToWebUrl(Context.Session("DocumentsFolder"), Value, Context.Request.Url.AbsoluteUri)
                        Me.lnkHyperLink.NavigateUrl = sUrl
                        Me.lnkHyperLink.Text = GetShortFileName(Value)
                    Else
                        'Е теекст (TextBox - text);
                        Me.txtTextBox.Text = GetValid(Value)
                    End If
                Case enMainType.MultilinedTextBox
                    ' The multi-line text box takes the value without GetValid, unlike the
                    ' single-line and drop-down branches.
                    Me.txtTextBox.Text = Value
                Case enMainType.DropDown
                    'Р выпадающий список );
                    Me.cboDropDown.Text = GetValid(Value)
                Case enMainType.CheckBoxList
                    'В Составные ключи (List boxes - checklist);
                    SetChecked(lstListBox, GetValid(Value))
                Case enMainType.CheckBox
                    'C Чекбоксы (CheckBoxes);
                    If Not IsDBNull(Value) AndAlso CStr(Value) > "" Then
                        Me.chkCheckBox.Checked = IIf(Value, True, False)
                    Else
                        Me.chkCheckBox.Checked = False
                    End If
                Case enMainType.DateOrTime
                    Dim i As Integer
                    Dim sDay As String, sMonth As String, sYear As String
                    Dim sDateRes As String

                    ' DBNull clears the text. Values that IsDate accepts are shown as they are,
                    ' and anything else goes through the manual parsing below.
                    If IsDBNull(Value) Then
                        Me.txtTextBox.Text = ""
                    Else
                        ' A date-time in the form dd.mm.yyyy hh:mm:ss followed by a space and one
                        ' digit is cut to its first 19 characters, and the one-digit-hour variant
                        ' to 18, so that IsDate can accept it.
                        If CStr(Value) Like "##.##.#### ##:##:## #" Then Value = Left(Value, 19)
                        If CStr(Value) Like "##.##.#### #:##:## #" Then Value = Left(Value, 18)

                        If IsDate(Value) Then
                            Me.txtTextBox.Text = Value
                        Else
                            If Trim(Value) > "" Then
                                Value = Trim(Value)
                                ' Slash-separated text is read as month/day/year. Exactly two
                                ' slashes are required; any other count leaves the text box
                                ' unchanged.
                                If Contains(Value, "/") Then
                                    i = SubstringCount(Value, "/")
                                    If i = 2 Then
                                        sMonth = BeforeSubstr(Value, "/", , 1)
                                        sDay = AfterAndBeforeSubstr(Value, "/", "/")
                                        ' If the first part cannot be a month, the two parts are
                                        ' swapped. For example, a first part of 25 and a second
                                        ' part of 04 make 25 the day and 04 the month.
                                        If Val(sMonth) > 12 Then ExchangeValues(sDay, sMonth)
                                        sYear = AfterSubstrRev(Value, "/")
                                        ' Non-digits are stripped from the year before DateSerial
                                        ' builds the date, which is then shown as text.
                                        sYear = RemoveNonNumbers(sYear)
                                        sDateRes = DateSerial(Val(sYear), Val(sMonth), Val(sDay))
                                        Me.txtTextBox.Text = sDateRes
                                    End If
                                Else
                                    ' Text without slashes is converted by MyCDate and shown as it
                                    ' returns.
                                    Value = MyCDate(Value)
                                    Me.txtTextBox.Text = Value
                                End If
                            Else
                                Me.txtTextBox.Text = ""
                            End If
                        End If
                    End If
                Case enMainType.Picture

                    ' Only byte arrays produce an image. Any other non-DBNull value leaves the
                    ' picture as it is, while DBNull removes the image control and disposes of it.
                    If Not IsDBNull(Value) Then
                        If TypeName(Value) = "Byte()" Then

                            ' A previous image is hidden before the new file is written, so a
                            ' failure partway through does not keep showing the old picture.
                            If Me.imgPicture.ImageUrl > "" Then
                                Me.imgPicture.ImageUrl = ""
                                Me.imgPicture.Visible = False
                            End If

                            ' The bytes are written to a new file named "temp_" plus a random
                            ' string plus ".jpg" in the session's ImagesFolder, which is created
                            ' when missing. Each call therefore adds another file.
                            Dim sImgFold As String = Me.Context.Session("ImagesFolder")
                            If Not FolderExists(sImgFold) Then
                                CreateFolder(sImgFold)
                            End If
                            Dim sImgFile As String = "temp_" & GetRandomString(3, 4) & ".jpg"
                            Dim sImgPath As String = BuildPath(sImgFold, sImgFile)
                            FromArrayToFile(Value, sImgPath)
                            ' The image URL is the current page URL with its last path segment
                            ' removed, followed by "/Images/" and the file name. For a request to
                            ' localhost with a port, the port is dropped from the authority.
                            Dim sUrl As String = Me.Context.Request.Url.AbsoluteUri
                            sUrl = BeforeSubstrRev(sUrl, "/")
                            If Me.Context.Request.Url.Authority Like "localhost:#*" Then
                                sUrl = Replace(sUrl, Me.Context.Request.Url.Authority, "localhost")
                            End If
                            sUrl &= "/Images/" & sImgFile
                            Me.imgPicture.ImageUrl = sUrl
                            If Not Me.imgPicture.Visible Then
                                Me.imgPicture.Visible = True
                            End If

                        End If
                    Else
                        ' After Remove and Dispose, imgPicture is still referenced. Render for a
                        ' Picture kind reads its ImageUrl, which is "" here, so it takes the
                        ' upload-only branch.
                        Me.imgPicture.ImageUrl = ""
                        Me.imgPicture.Visible = False
                        Me.Controls.Remove(Me.imgPicture)
                        Me.imgPicture.Dispose()
                    End If
                Case Else
            End Select

        End Set
    End Property

    Public ReadOnly Property FieldType() As String
        Get

            FieldType = Me.m_sFieldType

        End Get
    End Property

    Public Property Caption() As String
        Get

            Caption = Me.lblCaption.Text

        End Get
        Set(ByVal Value As String)

            Me.lblCaption.Text = Value

        End Set
    End Property

    Public ReadOnly Property DropDownListControl() As DropDownList
        Get

            DropDownListControl = Me.cboDropDown

        End Get
    End Property

    Public Property DDLDataTextField() As String
        Get
            DDLDataTextField = cboDropDown.DataTextField
        End Get
        Set(ByVal Value As String)
            cboDropDown.DataTextField = Value
        End Set
    End Property

    Public Property DDLDataValueField() As String
        Get
            DDLDataValueField = cboDropDown.DataValueField
        End Get
        Set(ByVal Value As String)
            cboDropDown.DataValueField = Value
        End Set
    End Property

    ''' <summary>
    ''' The four Control* layout properties are kept in ViewState as strings. Render reads them with
    ''' Val, so a missing or non-numeric value counts as 0.
    ''' </summary>
    Public Property ControlLeft() As String

        Get

            ControlLeft = ViewState("ControlLeft")

        End Get

        Set(ByVal Value As String)

            ViewState("ControlLeft") = Value

        End Set

    End Property

    Public Property ControlTop() As String

        Get

            ControlTop = ViewState("ControlTop")

        End Get

        Set(ByVal Value As String)

            ViewState("ControlTop") = Value

        End Set

    End Property

    Public Property ControlWidth() As String

        Get

            ControlWidth = ViewState("ControlWidth")

        End Get

        Set(ByVal Value As String)

            ViewState("ControlWidth") = Value

        End Set

    End Property

    Public Property ControlHeight() As String

        Get

            ControlHeight = ViewState("ControlHeight")

        End Get

        Set(ByVal Value As String)

            ViewState("ControlHeight") = Value

        End Set

    End Property

    ''' <summary>
    ''' Changing this after Init does not rebuild the child controls, which CreateChildControls
    ''' created according to the value Init stored.
    ''' </summary>
    Public Property LinkButton() As Integer
        Get

            Return Me.m_iLinkButton

        End Get
        Set(ByVal Value As Integer)
            m_iLinkButton = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Controls() As System.Web.UI.ControlCollection
        Get
            Return MyBase.Controls
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Builds the label and only the controls needed for m_lMainType, so Init must set m_lMainType
    ''' and m_sField before EnsureChildControls triggers this method. Clearing first prevents
    ''' duplicate children if it runs again.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        Controls.Clear()

        lblCaption = New Label()
        ' The label ID reuses the field name, so the label can be addressed inside the naming
        ' container.
        lblCaption.ID = "lbl" & m_sField
        Controls.Add(lblCaption)
        lblCaption.Visible = True

        Select Case m_lMainType
            Case enMainType.Picture
                imgPicture = New System.Web.UI.WebControls.Image()
                Controls.Add(imgPicture)
                imgPicture.Visible = True

                ' Pictures get both an Image for the current picture and a FileUpload for a
                ' replacement. Render decides whether the image and its clear link are shown.
                fupFile = New FileUpload()
                fupFile.Height = Unit.Pixel(22)
                fupFile.CssClass = "CFileUpload"
                Controls.Add(fupFile)
                fupFile.Visible = True
            Case enMainType.TextBox
                If m_iLinkButton = 1 Then
                    lnkHyperLink = New HyperLink()
                    lnkHyperLink.Font.Bold = True
                    Controls.Add(lnkHyperLink)
                    lnkHyperLink.Visible = True

                    fupFile = New FileUpload()
                    fupFile.Height = Unit.Pixel(22)
                    fupFile.CssClass = "CFileUpload"
                    ' For sessions marked as Firefox, the upload gets an explicit size attribute.
                    If Me.Context.Session("Browser") = "Firefox" Then
                        fupFile.Attributes.Add("size", "34")
                    End If
                    Controls.Add(fupFile)
                    fupFile.Visible = True
                Else
                    'Е теекст (TextBox - text);
                    txtTextBox = New TextBox()
                    Controls.Add(txtTextBox)
                    txtTextBox.Visible = True
                End If
            Case enMainType.MultilinedTextBox
                txtTextBox = New TextBox()
                txtTextBox.TextMode = TextBoxMode.MultiLine
                ' The field named EmailBody gets a taller text area, 108 pixels instead of 63.
                ' Render only enlarges these heights and never shrinks them.
                If Me.m_sField = "EmailBody" Then
                    txtTextBox.Height = Unit.Pixel(108)
                Else
                    txtTextBox.Height = Unit.Pixel(63)
                End If
                Controls.Add(txtTextBox)
                txtTextBox.Visible = True
            Case enMainType.DropDown
                'Р выпадающий список );
                cboDropDown = New DropDownList()
                cboDropDown.Height = Unit.Pixel(22)
                ' The drop-down does not post back. Its choice reaches the server through the
                ' control's own value and through the client handler that copies it into
                ' hidCommon.
                cboDropDown.AutoPostBack = False
                ' This handler replaces the value of the page-wide hidCommon field with the selected
                ' value, keeping the "|field|" markers that the clear buttons append to it.
                cboDropDown.Attributes.Add("onchange", "hidCommon.value=this.value+(hidCommon.value.match(/\|[^|:]+\|/g)||[]).join('');")
                Controls.Add(cboDropDown)
                cboDropDown.Visible = True
            Case enMainType.CheckBoxList
                'В Составные ключи (List boxes - checklist);
                lstListBox = New CheckBoxList()
                lstListBox.CellPadding = 0
                lstListBox.CellSpacing = 0
                lstListBox.Height = Unit.Pixel(63)
                Controls.Add(lstListBox)
                lstListBox.Visible = True
            Case enMainType.CheckBox
                'C Чекбоксы (CheckBoxes);
                chkCheckBox = New CheckBox()
                chkCheckBox.Height = Unit.Pixel(22)
                Controls.Add(chkCheckBox)
                chkCheckBox.Visible = True
            Case enMainType.DateOrTime
                ' The date text box is created without setting Visible, unlike the other kinds.
                txtTextBox = New TextBox()
                Controls.Add(txtTextBox)
        End Select

        ' In view-only mode no choose button is created, so m_bChooseButton keeps whatever value
        ' GetMyBoxMainType set.
        If Not m_bOnlyView Then

            If m_lMainType = enMainType.TextBox Or m_lMainType = enMainType.MultilinedTextBox Then
                ' For text kinds, ChooseButtonOrDropDownLogic is evaluated again on the lookups
                ' table, and CBoolPS turns its result into the flag.
                m_bChooseButton = CBoolPS(ChooseButtonOrDropDownLogic(m_sLookupsTable))
            End If

            If m_bChooseButton Then
                ' This server button is added to the child tree, but Render writes its own HTML
                ' input button for the choose action.
                cmdChoose = New Button()
                cmdChoose.Text = "..."
                Controls.Add(cmdChoose)
                cmdChoose.Visible = True
                ' When the lookups table is a SELECT query, the full query is stored in Session
                ' under "<table>.FORMULA" and m_sLookupsTable is reduced to the table name. For
                ' example, a query selecting from Users is stored under "Users.FORMULA", and
                ' Render then passes "Users" to the selection window.
                If IsSelectQuery(m_sLookupsTable) Then
                    Dim sTable As String = GetFromClauseTable(m_sLookupsTable)
                    HttpContext.Current.Session(sTable & ".FORMULA") = m_sLookupsTable
                    m_sLookupsTable = GetFromClauseTable(m_sLookupsTable)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the optional positioning block, the caption, a wrapper div, the control for the
    ''' current kind with any extras, the optional description, and then closes the divs in reverse
    ''' order.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        Dim sHtml As String = ""
        Dim bPositioned As Boolean

        Dim lOldLeft As Integer = 0
        Dim lLeft As Integer
        Dim lTop As Integer
        Dim lWidth As Integer
        Dim lHeight As Integer

        lLeft = Val(Me.ControlLeft)
        lTop = Val(Me.ControlTop)
        lWidth = Val(Me.ControlWidth)
        lHeight = Val(Me.ControlHeight)

        ' Absolute positioning is used only when left or top is non-zero. For example, ControlLeft
        ' "120", ControlTop "0" and ControlWidth "200" produce a DIV with
        ' position:absolute;left:120px;width:200px, while width and height alone never trigger
        ' positioning.
        bPositioned = lLeft <> 0 Or lTop <> 0

        If bPositioned Then
            sHtml &= "<DIV style=""white-space:nowrap;"

            sHtml = sHtml & "position:absolute;"
            If lLeft <> 0 Then
                sHtml = sHtml & "left:" & lLeft & "px;"
            End If
            If lTop <> 0 Then
                sHtml = sHtml & "top:" & lTop & "px;"
            End If

            If lWidth <> 0 Then
                sHtml = sHtml & "width:" & lWidth & "px;"
            End If
            If lHeight <> 0 Then
                sHtml = sHtml & "height:" & lHeight & "px;"
            End If
            sHtml &= """>"

            writer.Write(sHtml)
        End If

        ' An empty caption renders no label. A non-zero layout width is also applied to the label.
        If Caption > "" Then
            If lWidth <> 0 Then
                lblCaption.Width = Unit.Pixel(lWidth)
            End If
            lblCaption.RenderControl(writer)
        End If

        sHtml = "<div style=""white-space:nowrap;margin:3px 0px 6px 0px;"

        ' A check box list is wrapped in a bordered, scrolling box 70 pixels high and 4 pixels
        ' wider than MainControlWidth, so 200 gives 204.
        If Me.m_lMainType = enMainType.CheckBoxList Then
            sHtml = sHtml & "overflow:auto;border:1px solid #7f9db9;height:70px;width:" & MainControlWidth + 4 & "px;"
        End If
        sHtml &= """>"
        writer.Write(sHtml)
        ' The control's own WebControl attributes are queued on the writer, so they are emitted on
        ' the next tag that a child opens with RenderBeginTag, which is the first control rendered
        ' below.
        AddAttributesToRender(writer)

        Select Case Me.MainType
            Case enMainType.Picture
                'Z изображение;
                If Me.imgPicture.ImageUrl > "" Then
                    ' When a current image exists, it is shown in a table together with a clear
                    ' link. Clicking it appends "|field|" to hidCommon and deletes the table row,
                    ' which the Value getter then reports as "".
                    fupFile.Style.Add("margin", "1px 0px 2px 0px")
                    fupFile.RenderControl(writer)
                    sHtml = "<table id=""tbl" & m_sField & "Picture"" border=""0"" cellpadding=""0"" cellspacing=""0"">"
                    sHtml &= "<tr>"
                    sHtml &= "<td valign=""top"" style=""padding-top:4px;"">"
                    writer.Write(sHtml)
                    imgPicture.RenderControl(writer)
                    sHtml = "</td>"
                    sHtml &= "<td valign=""top"" style=""padding-top:4px;"">&nbsp;&nbsp;"
                    sHtml &= "<a href=""javascript: //"" onclick=""hidCommon.value+='|'+'" & m_sField & "'+'|';"
                    sHtml &= "tbl" & m_sField & "Picture.deleteRow(0);"">"
                    sHtml &= "<img id=""imgClear" & m_sField & """ src=""Images/Clear.gif"" title=""Удалить картинку"" alt="""" border=""0"" width=""16"" height=""15"""
                    sHtml &= " onMouseOver=""imgClear" & m_sField & ".src='Images/Clear2.gif';"""
                    sHtml &= " onMouseOut=""imgClear" & m_sField & ".src='Images/Clear.gif';"" />"
                    sHtml &= "</a>"
                    sHtml &= "</td>"
                    sHtml &= "</tr>"
                    sHtml &= "</table>"
                    writer.Write(sHtml)
                Else
                    ' Without an image, only the upload is shown at nearly full width.
                    fupFile.Style.Add("margin", "1px 2px 2px 0px")
                    fupFile.Style.Add("width", "99%")
                    fupFile.RenderControl(writer)
                End If

            Case enMainType.TextBox
                'Е теекст (TextBox - text);
                If m_iLinkButton = 1 Then
                    ' The link and its clear button are shown only when the link has both text and
                    ' a target. Otherwise only the upload is rendered.
                    If Me.lnkHyperLink.Text > "" And Me.lnkHyperLink.NavigateUrl > "" Then
                        fupFile.Style.Add("margin", "1px 0px 2px 0px")
                        fupFile.Style.Add("width", "99%")
                        fupFile.RenderControl(writer)
                        sHtml = "<table id=""tbl" & m_sField & "Link"" border=""0"" cellpadding=""0"" cellspacing=""0"">"
                        sHtml &= "<tr>"
                        sHtml &= "<td nowrap valign=""top"" style=""padding-top:4px;"">"
                        writer.Write(sHtml)
                        lnkHyperLink.RenderControl(writer)
                        sHtml = "</td>"
                        sHtml &= "<td valign=""top"" style=""padding-top:4px;"">&nbsp;&nbsp;"
                        sHtml &= "<a href=""javascript: //"" onclick=""hidCommon.value+='|'+'" & m_sField & "'+'|';"
                        sHtml &= "tbl" & m_sField & "Link.deleteRow(0);"">"
                        sHtml &= "<img id=""imgClear" & m_sField & """ src=""Images/Clear.gif"" title=""Удалить ссылку"""
                        sHtml &= " alt="""" border=""0"" width=""16"" height=""15"""
                        sHtml &= " onMouseOver=""imgClear" & m_sField & ".src='Images/Clear2.gif';"""
                        sHtml &= " onMouseOut=""imgClear" & m_sField & ".src='Images/Clear.gif';"" />"
                        sHtml &= "</a>"
                        sHtml &= "</td>"
                        sHtml &= "</tr>"
                        sHtml &= "</table>"
                        writer.Write(sHtml)
                    Else
                        fupFile.Style.Add("margin", "1px 2px 2px 0px")
                        fupFile.Style.Add("width", "99%")
                        fupFile.RenderControl(writer)
                    End If
                Else
                    ' The key filters depend on the field type: dates allow date characters,
                    ' integer types allow digits only, and fractional types also allow comma and
                    ' dot. Strings get no filter.
                    If DateTimeFieldType(m_sFieldType) Then
                        OnlyDateInput(Me.txtTextBox, ".")
                    ElseIf IntNumericFieldType(m_sFieldType) Then
                        OnlyNumberInput(Me.txtTextBox, False)
                    ElseIf FractionalNumericFieldType(m_sFieldType) Then
                        OnlyNumberInput(Me.txtTextBox)
                    ElseIf StringFieldType(m_sFieldType) Then
                        lOldLeft = 0
                    End If
                    ' Sets the CSS caret colour for the text box.
                    Me.txtTextBox.Style.Add("caret-color", "DimGray")
                    If m_bChooseButton Then
                        If lWidth = 0 Then
                            ' The text box is made 26 pixels narrower to leave room for the
                            ' 24-pixel button, so a layout width of 200 gives 174. With no layout
                            ' width, the box's own width is used instead.
                            Me.txtTextBox.Width = Unit.Pixel(MainControl.Width.value - 26)
                        Else
                            Me.txtTextBox.Width = Unit.Pixel(lWidth - 26)
                        End If
                        Me.txtTextBox.RenderControl(writer)
                        ' The button passes the lookups table, the lookups field and this box's ID
                        ' to ChooseButtonClick. Because the ID is written unquoted, the script
                        ' receives the element with that ID, and the popup uses its id as the
                        ' Target parameter.
                        sHtml = "<input type=""button"" id=""btnChoose" & m_sField & """ value=""...""" _
                        & " onClick=""ChooseButtonClick('" & m_sLookupsTable & "', '" & m_sLookupsTableField & "', " & Me.ID & ")"""
                        sHtml &= " style=""padding:0px 0px 0px 0px;width:24px;"" />"
                        writer.Write(sHtml)
                        Dim sJavaScript As String
                        Dim sScript As String
                        ' The popup URL carries the table, the field, the current hidCommon value
                        ' and the target element's id. The window is sized to 80% of the available
                        ' screen width and 70% of its height.
                        sJavaScript = "function ChooseButtonClick(sLookupsTable, sLookupsTableField, txt) {" & vbCr
                        sScript = "'SelectValue.aspx?DbTable='+sLookupsTable+'&Field='+sLookupsTableField+'&hidCommon='+hidCommon.value+'&Target='+txt.id"
                        sJavaScript = sJavaScript & "var sRet = window.open(" & sScript & ", '_blank', 'left=40,top=40,width=' + window.screen.availWidth*0.8 + ',height=' + window.screen.availHeight*0.7 + ',resizable=1,scrollbars=1,status=0,titlebar=0,toolbar=0,location=0');" & vbCr
                        sJavaScript = sJavaScript & "}" & vbCr
                        ' The script is registered once per page under the key CHOOSEBUTTONCLICK,
                        ' so every choose-button box on the page shares one copy of the function.
                        Page.ClientScript.RegisterStartupScript(Me.GetType(), "CHOOSEBUTTONCLICK", sJavaScript, True)
                    Else
                        ' lOldLeft is always 0 at this point, so the width is the layout width or
                        ' the box's own width, each passed through fNoLess with 10 as the bound.
                        If lWidth = 0 Then
                            Dim lMainWidth As Integer = Me.MainControl.Width.value
                            Me.txtTextBox.Width = Unit.Pixel(fNoLess(lMainWidth - lOldLeft, 10))
                        Else
                            Me.txtTextBox.Width = Unit.Pixel(fNoLess(lWidth - lOldLeft, 10))
                        End If
                        ' A layout height of 21 is treated like 0, so both keep the box's own
                        ' height, with 15 as the bound. Any other height is used directly.
                        If lHeight = 21 Then
                            Me.txtTextBox.Height = Unit.Pixel(fNoLess(Me.MainControl.Height.value, 15))
                        ElseIf lHeight = 0 Then
                            Me.txtTextBox.Height = Unit.Pixel(fNoLess(Me.MainControl.Height.value, 15))
                        Else
                            Me.txtTextBox.Height = Unit.Pixel(fNoLess(lHeight, 15))
                        End If
                        Me.txtTextBox.RenderControl(writer)
                    End If
                End If
            Case enMainType.MultilinedTextBox
                'D теекст  многострочный (MULTILINED TextBox)
                If lHeight > Me.txtTextBox.Height.Value Then
                    ' A multi-line box only grows: a layout height of 40 leaves the default 63,
                    ' while 150 raises it to 150.
                    Me.txtTextBox.Height = Unit.Pixel(fNoLess(lHeight, 15))
                End If
                Me.txtTextBox.RenderControl(writer)
            Case enMainType.DropDown
                'Р выпадающий список );
                If lWidth = 0 Then
                    ' With no layout width, the drop-down's own width is re-applied in pixels,
                    ' including the 6 extra pixels added by MainControlWidth.
                    Me.cboDropDown.Width = Unit.Pixel(Me.MainControl.Width.value)
                Else
                    Me.cboDropDown.Width = Unit.Pixel(fNoLess(lWidth, 10))
                End If
                Me.cboDropDown.RenderControl(writer)
            Case enMainType.CheckBoxList
                'В Составные ключи (List boxes - checklist);
                Me.lstListBox.Style.Add("margin", "0px 0px 0px 0px")
                ' The check box list fills the scrolling wrapper written above, with no margin or
                ' padding and a white background.
                Me.lstListBox.Style.Add("padding", "0px 0px 0px 0px")
                Me.lstListBox.Style.Add("width", "100%")
                Me.lstListBox.Style.Add("background-color", "White")

                Me.lstListBox.RenderControl(writer)

            Case enMainType.CheckBox
                'C Чекбоксы (CheckBoxes);
                Me.chkCheckBox.RenderControl(writer)
            Case enMainType.DateOrTime
                'G дата-время (date-time);
                Me.txtTextBox.RenderControl(writer)
            Case Else
        End Select


        ' The description is written as raw HTML inside the wrapper div. This happens only when
        ' Init enabled inline descriptions, and in that case the caption gets no tooltip.
        If m_bShowDescriptions Then
            If m_sDescription > "" Then
                sHtml = "<div class=""CFieldDescription"">" & m_sDescription & "</div>"
                writer.WriteLine(sHtml)
            End If
        End If

        writer.WriteLine("</div>")

        ' The outer positioning DIV is closed only when it was opened.
        If bPositioned Then
            writer.WriteLine("</DIV>")
        End If

    End Sub

    ''' <summary>
    ''' Attaches a client-side digit filter and a number check to a text box. The script functions
    ''' are registered under fixed keys, so each page holds only one copy however many boxes call
    ''' this.
    ''' </summary>
    Public Sub OnlyNumberInput(ByVal txtA As TextBox, Optional ByVal bCommaAndDot As Boolean = True)

        Dim sJavaScript As String

        sJavaScript = "function OnlyNumberInput(bCommaAndDot) {" & vbCr
        sJavaScript = sJavaScript & "var bRes;" & vbCr
        ' Key codes 48 to 57 are the digits. When commas and dots are allowed, 44 and 46 are
        ' accepted as well. A rejected key is cancelled through event.returnValue and a message is
        ' shown in the status bar.
        sJavaScript = sJavaScript & "bRes = ((event.keyCode > 47) && (event.keyCode < 58));" & vbCr
        sJavaScript = sJavaScript & "if ((!bRes) && (bCommaAndDot)) {" & vbCr
        sJavaScript = sJavaScript & "bRes = ((event.keyCode == 44) || (event.keyCode == 46));" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr
        sJavaScript = sJavaScript & "if (bRes) {" & vbCr
        sJavaScript = sJavaScript & "window.status = '';" & vbCr
        sJavaScript = sJavaScript & "} else {" & vbCr
        sJavaScript = sJavaScript & "window.status = 'Данный символ не является числом!';" & vbCr
        sJavaScript = sJavaScript & "event.returnValue = false;" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "NUMBERINPUT", sJavaScript, True)

        ' The per-box choice is passed as a number through MyAbs. That is why integer fields
        ' (False) and fractional fields (True) can share the one registered function.
        txtA.Attributes.Add("onkeypress", "return OnlyNumberInput(" & MyAbs(bCommaAndDot) & ");")

        sJavaScript = "function ValidateNumber() " & vbCr
        sJavaScript = sJavaScript & "{" & vbCr
        sJavaScript = sJavaScript & "var el = event.srcElement;" & vbCr
        ' JavaScript's string replace removes only the first comma, so "1,234" passes as 1234
        ' while "1,2,3" becomes "12,3", is not a number, and is flagged in red with an alert.
        sJavaScript = sJavaScript & "if (isNaN(el.value.replace(',', ''))) {" & vbCr
        sJavaScript = sJavaScript & "el.style.color = 'Red';" & vbCr
        sJavaScript = sJavaScript & "el.title = el.value + ' не является числом!';" & vbCr
        sJavaScript = sJavaScript & "alert(el.title);" & vbCr
        sJavaScript = sJavaScript & "return false;" & vbCr
        sJavaScript = sJavaScript & "} else {" & vbCr
        sJavaScript = sJavaScript & "el.style.color = 'Black';" & vbCr
        sJavaScript = sJavaScript & "el.title = '';" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "VALIDATENUMBER", sJavaScript, True)

        txtA.Attributes.Add("onchange", "return ValidateNumber();")
        ' The onchange and maxlength attributes replace any values set earlier by the same name.
        ' The text is limited to 15 characters.
        txtA.Attributes.Add("maxlength", "15")

    End Sub

    ''' <summary>
    ''' Attaches a date key filter and a date check to a text box. Because the scripts are
    ''' registered once per page under fixed keys, the separator and the example year baked into
    ''' them come from the first box that calls this.
    ''' </summary>
    Public Sub OnlyDateInput(ByVal txtA As TextBox, Optional ByVal sDateSep As String = ".")

        Dim sJavaScript As String

        sJavaScript = "function DateInput() {" & vbCr
        ' Accepted key codes run from 46 to 58, which cover dot, slash, the digits and colon, plus
        ' 32 for space. Any other key is cancelled with a status-bar message.
        sJavaScript = sJavaScript & "if (((event.keyCode > 45) && (event.keyCode<59)) || (event.keyCode == 32)) {" & vbCr
        sJavaScript = sJavaScript & "window.status = '';" & vbCr
        sJavaScript = sJavaScript & "} else {" & vbCr
        sJavaScript = sJavaScript & "window.status = 'Этот символ не может присутствовать в дате!'; event.returnValue = false;" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "DATEINPUT", sJavaScript, True)

        txtA.Attributes.Add("onkeypress", "return DateInput();")

        ' An empty value counts as valid. Anything else must pass MyIsDate, otherwise the text
        ' turns red and an alert shows an example date that uses the separator and the current
        ' year.
        sJavaScript = "function ValidateDate() {" & vbCr
        sJavaScript = sJavaScript & "var el = event.srcElement;" & vbCr
        sJavaScript = sJavaScript & "if ((el.value == '') || (MyIsDate(el.value))) {" & vbCr
        sJavaScript = sJavaScript & "el.style.color = 'Black';" & vbCr
        sJavaScript = sJavaScript & "} else {" & vbCr
        sJavaScript = sJavaScript & "el.style.color = 'Red';" & vbCr
        sJavaScript = sJavaScript & "el.title = '""' + el.value + '"" - некорректное значение даты. Пример: 31" & sDateSep & "12" & sDateSep & Year(Now) & "';" & vbCr
        sJavaScript = sJavaScript & "alert(el.title);" & vbCr
        sJavaScript = sJavaScript & "return false;" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr
        sJavaScript = sJavaScript & "}" & vbCr

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "VALIDATEDATE", sJavaScript, True)

        txtA.Attributes.Add("onchange", "return ValidateDate();")

        ' MyIsDate is a VBScript function with its own script tag, which is why it is registered
        ' with addScriptTags False. It relies on a browser that runs text/vbscript.
        sJavaScript = "<script type=""text/vbscript"">" & vbCr
        sJavaScript = sJavaScript & "Function MyIsDate(s)" & vbCr
        sJavaScript = sJavaScript & "  If Len(s) <= 19 Then" & vbCr
        ' A valid value must be at most 19 characters, be accepted by IsDate, and have the
        ' separator at positions 3 and 6, as in "dd.mm.yyyy". A longer value leaves the result
        ' Empty, which the caller treats as false.
        sJavaScript = sJavaScript & "    MyIsDate = (IsDate(s) And Mid(s, 3, 1)=""" & sDateSep & """ And Mid(s, 6, 1)=""" & sDateSep & """)" & vbCr
        sJavaScript = sJavaScript & "  End If" & vbCr
        sJavaScript = sJavaScript & "End Function" & vbCr
        sJavaScript = sJavaScript & "</script>" & vbCr

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "MYISDATE", sJavaScript, False)

        txtA.Attributes.Add("maxlength", "19")

    End Sub

    ''' <summary>
    ''' Removes the handler and length attributes that OnlyNumberInput, OnlyDateInput and EditMask
    ''' add to a text box.
    ''' </summary>
    Private Sub ClearAllAttributes(ByVal txtA As TextBox)

        txtA.Attributes.Remove("onkeypress")
        txtA.Attributes.Remove("onchange")
        txtA.Attributes.Remove("maxlength")
        txtA.Attributes.Remove("onblur")

    End Sub

    ''' <summary>
    ''' Maps a field to an enMainType. In edit mode a Boolean or binary type wins over any lookups;
    ''' in view mode lookups and formulas are checked first. Neither branch returns DateOrTime, so
    ''' date fields become TextBox.
    ''' </summary>
    Private Function GetMyBoxMainType(ByVal bOnlyView As Boolean, ByVal sField As String, ByVal sFieldType As String, ByVal lFieldSize As Integer, ByVal sMultipleCheckDelim As String, ByVal sLookups As String, ByVal sLookupsTable As String) As Integer

        ' The edit-mode order decides ties. For example, a Boolean field with lookups still
        ' becomes a CheckBox, and a field with both a multiple-check delimiter and lookups becomes
        ' a CheckBoxList.
        If Not bOnlyView Then
            If sFieldType = "Boolean" Then
                'C Чекбоксы (CheckBoxes);
                GetMyBoxMainType = enMainType.CheckBox
            ElseIf sFieldType = "Byte[]" Or sFieldType = "LongVarBinary" Then
                'I картинки (PictureBox)
                GetMyBoxMainType = enMainType.Picture
            ElseIf sMultipleCheckDelim > "" Then
                ' The delimiter is checked before the lookups, so a field with both is shown as a
                ' check box list, and MainType then fills it from the lookups.
                GetMyBoxMainType = enMainType.CheckBoxList
            ElseIf sLookups > "" Then
                'В Составные ключи (List boxes - checklist);
                GetMyBoxMainType = enMainType.DropDown
            ElseIf sLookupsTable > "" Then
                'This happens when there are a lot of values
                '  Or, when its too cumbersome to show the list, say a list of users in the WorkManager etc.
                'In this case the user is able to enter a '%'-character and leave the control.
                'The search will be conducted with "like '%xxx%'" in the SQL WHERE-condition.
                m_bChooseButton = CBoolPS(ChooseButtonOrDropDownLogic(m_sLookupsTable))
                ' A choose button goes with a TextBox, else the field gets a drop-down.
                If m_bChooseButton Then
                    ' Besides returning the kind, this branch sets m_bChooseButton, which Render
                    ' later uses to draw the "..." button next to the text box.
                    GetMyBoxMainType = enMainType.TextBox
                Else
                    GetMyBoxMainType = enMainType.DropDown
                End If
            ElseIf sFieldType = "String" And m_bWrapText Then
                'N многострочный текст (TextArea); _ 
                '  такая высота, как на форме. _
                '  Нормальный перенос строк
                GetMyBoxMainType = enMainType.MultilinedTextBox
            ElseIf sFieldType = "String" Then
                'Е теекст (TextBox - text), если TextAlign Left;
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "Int16" Or sFieldType = "Int32" Then
                'Е теекст (TextBox - text), если TextAlign Right;
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "Currency" Or sFieldType = "Double" Or sFieldType = "Single" _
                Or sFieldType = "Numeric" Or sFieldType = "Decimal" Then
                'Е теекст (TextBox - text), если TextAlign Right;
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "DateTime" Or sFieldType = "DBTimeStamp" Then
                'Е теекст (TextBox - text), если TextAlign Right;
                GetMyBoxMainType = enMainType.TextBox
            Else
                'A пароли
                GetMyBoxMainType = enMainType.TextBox
            End If
        Else
            ' View mode checks lookups and formulas before the field type, so a Boolean field with
            ' lookups shows as a drop-down instead of a check box.
            If sMultipleCheckDelim > "" Then
                GetMyBoxMainType = enMainType.CheckBoxList
            ElseIf sLookups > "" Then
                'В Составные ключи (List boxes - checklist);
                GetMyBoxMainType = enMainType.DropDown
            ElseIf LikesAny(sLookupsTable, True, New String() {"Формула: *", "FORMULA: *"}) Then
                'R Формула: ...
                '  Common logic: Find the combobox in DDLs, if not - in frmF, if not in cmnDream. 
                '  Use the formula of the combobox to define type:
                If StartsWith(Mid(sLookupsTable, 10), "SELECT * ") Then
                    'F теекст ---  read-only (TextBox - ReadOnly property set to object).
                    GetMyBoxMainType = enMainType.TextBox
                Else
                    ' Both "FORMULA: " and its Russian counterpart are 9 characters long, so Mid
                    ' from position 10 starts right after the prefix. For example, "FORMULA:
                    ' SELECT * FROM T" yields "SELECT * FROM T" and a TextBox, while any other
                    ' formula gives a DropDown.
                    GetMyBoxMainType = enMainType.DropDown
                End If
            ElseIf sFieldType = "String" And m_bWrapText Then
                'N многострочный текст (TextArea); _ 
                '  такая высота, как на форме. _
                '  Нормальный перенос строк
                GetMyBoxMainType = enMainType.MultilinedTextBox
            ElseIf sFieldType = "String" Then
                'F теекст ---  read-only (TextBox - ReadOnly property set to object).
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "Boolean" Then
                'C Чекбоксы (CheckBoxes);
                GetMyBoxMainType = enMainType.CheckBox
            ElseIf sFieldType = "DateTime" Or sFieldType = "DBTimeStamp" Then
                'Е теекст (TextBox - text), если TextAlign Right;
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "Int16" Or sFieldType = "Int32" Then
                'F теекст ---  read-only (TextBox - ReadOnly property set to object).
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "Currency" Or sFieldType = "Double" Or sFieldType = "Single" _
            Or sFieldType = "Numeric" Or sFieldType = "Decimal" Then
                'F теекст ---  read-only (TextBox - ReadOnly property set to object).
                GetMyBoxMainType = enMainType.TextBox
            ElseIf sFieldType = "Byte[]" Or sFieldType = "LongVarBinary" Then
                'I картинки (PictureBox)
                GetMyBoxMainType = enMainType.Picture
            Else
                'A пароли
                GetMyBoxMainType = enMainType.TextBox
            End If
        End If

    End Function

End Class
