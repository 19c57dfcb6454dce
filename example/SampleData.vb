''' <summary>
''' The example's data: the tables the page shows and the tblSettings rows the grid reads. The data-service
''' stand-in keeps the DataSet built here and changes it.
''' </summary>
Public Module SampleData

    ''' <summary>
    ''' This is called by GridPage.OnPreInit only while Application("WS") is empty. The returned
    ''' DataSet is handed to the DataService that all sessions share.
    ''' </summary>
    Public Function Build() As DataSet
        Dim ds As New DataSet("Example")
        ' These names feed both tblOrders.Customer and tblCustomers.Name, so every order's
        ' customer is in the lookup table. The index (i - 1) \ 5 gives orders 1-5 the first name
        ' and orders 21-25 the fifth.
        Dim aCustomers() As String = {"Альфа", "Бета", "Гамма", "Дельта", "Омега"}
        Dim aStatuses() As String = {"Новый", "В работе", "Закрыт"}

        Dim dt As DataTable = ds.Tables.Add("tblOrders")
        ' The columns' extended properties also describe the example's editors for the selected record.
        AddColumn(dt, "ID", GetType(Integer), "№")
        AddColumn(dt, "OrderDate", GetType(DateTime), "Дата").ExtendedProperties("Format") = "dd.mm.yyyy"
        With AddColumn(dt, "Customer", GetType(String), "Клиент").ExtendedProperties
            .Item("LookupsTable") = "SELECT * FROM tblCustomers"
            .Item("LookupsTableField") = "Name"
        End With
        ' Join makes the ~-separated list Новый~В работе~Закрыт, the same values the rows take
        ' through i Mod 3.
        AddColumn(dt, "Status", GetType(String), "Статус").ExtendedProperties("Lookups") = Join(aStatuses, "~")
        AddColumn(dt, "Amount", GetType(Decimal), "Сумма")
        AddColumn(dt, "Qty", GetType(Integer), "Кол-во").ExtendedProperties("DefaultValueDef") = "1"
        ' Even-numbered orders are paid, so 12 of the 25 rows have Paid True. DefaultPage's
        ' progress bar then shows 12 of 25.
        With AddColumn(dt, "Paid", GetType(Boolean), "Оплачен").ExtendedProperties
            ' DefaultPage reads ControlTop whenever ControlLeft exists, so the two are set
            ' together.
            .Item("ControlLeft") = "400"
            .Item("ControlTop") = "1500"
        End With
        With AddColumn(dt, "CardNo", GetType(String), "Карта").ExtendedProperties
            ' DefaultPage compares Confidential, ShowDescription and WrapText with the text 1, so
            ' any other value turns them off.
            .Item("Confidential") = "1"
            .Item("EditMask") = "0000 0000 0000 0000"
            .Item("Description") = "Номер банковской карты"
        End With
        With AddColumn(dt, "Note", GetType(String), "Примечание").ExtendedProperties
            .Item("WrapText") = "1"
            .Item("ShowDescription") = "1"
            .Item("Description") = "Любые пометки к заказу"
        End With
        AddColumn(dt, "Photo", GetType(Byte()), "Фото")
        With AddColumn(dt, "Tags", GetType(String), "Метки").ExtendedProperties
            .Item("Lookups") = "срочно~опт~доставка"
            ' Each Tags value holds several Lookups entries joined by this delimiter, as in the
            ' rows' срочно;доставка.
            .Item("MultipleCheckDelim") = ";"
        End With
        AddColumn(dt, "Contract", GetType(String), "Договор").ExtendedProperties("LinkButton") = "1"
        AddColumn(dt, "TotalCalc", GetType(Decimal), "Итого")
        ' Row values are positional and follow the column order above. For i = 4 they give status
        ' В работе, Amount 4000.5, Qty 5, Paid True, Note DBNull, no Photo, Tags опт and TotalCalc
        ' 20002.5.
        For i As Integer = 1 To 25
            dt.Rows.Add(i, New DateTime(2026, 1, 1).AddDays(i * 3), aCustomers((i - 1) \ 5), aStatuses(i Mod 3),
                        CDec(i * 1000 + 0.5), i Mod 7 + 1, i Mod 2 = 0, "4276 0000 0000 " & (1000 + i),
                        If(i Mod 4 = 0, DBNull.Value, "Заказ " & i), If(i Mod 5 = 1, BlankGif(), Nothing),
                        If(i Mod 2 = 1, "срочно;доставка", "опт"), "Contract_" & i & ".rtf", CDec((i * 1000 + 0.5) * (i Mod 7 + 1)))
        Next

        Dim dtItems As DataTable = ds.Tables.Add("tblOrderItems")
        AddColumn(dtItems, "ID", GetType(Integer), "№")
        AddColumn(dtItems, "OrderID", GetType(Integer), "Заказ")
        AddColumn(dtItems, "Product", GetType(String), "Товар")
        AddColumn(dtItems, "Price", GetType(Decimal), "Цена")
        ' Each order gets two items: OrderID (i - 1) \ 2 + 1 puts items 1 and 2 on order 1 and
        ' items 39 and 40 on order 20. Orders 21-25 therefore have none, and item 3 costs 30.
        For i As Integer = 1 To 40
            dtItems.Rows.Add(i, (i - 1) \ 2 + 1, "Товар " & i, CDec(i * 10))
        Next

        dt = ds.Tables.Add("tblCustomers")
        AddColumn(dt, "ID", GetType(Integer), "№")
        AddColumn(dt, "Name", GetType(String), "Клиент")
        AddColumn(dt, "City", GetType(String), "Город").ExtendedProperties("Lookups") = "Москва~Казань~Омск"
        AddColumn(dt, "RegDate", GetType(DateTime), "Дата регистрации")
        AddColumn(dt, "Email", GetType(String), "Почта")
        AddColumn(dt, "Letter", GetType(String), "Письмо")
        ' IDs run from 1 to 5 in the order of aCustomers, so ID 3 is Гамма, matching the UDB11
        ' entry's caption and its ID 3. City cycles through the three Lookups values.
        For i As Integer = 0 To UBound(aCustomers)
            dt.Rows.Add(i + 1, aCustomers(i), Split("Москва~Казань~Омск", "~")(i Mod 3), New DateTime(2026, 1, 10 + i),
                        "client" & (i + 1) & "@example.com", DBNull.Value)
        Next

        ' These are Key/Value rows, and GridPage.Query copies this table into every result it
        ' returns.
        dt = ds.Tables.Add("tblSettings")
        dt.Columns.Add("Key", GetType(String))
        dt.Columns.Add("Value", GetType(String))
        dt.Rows.Add("tblOrders.Caption", "Заказы")
        dt.Rows.Add("tblOrders.TableDescription", "Заказы клиентов")
        dt.Rows.Add("tblOrders.Totals", "Amount|Sum~Qty|Sum")
        dt.Rows.Add("tblOrders.Colorize", "Status|=|Закрыт|LightGray")
        dt.Rows.Add("tblOrders.OrderDate.Format", "dd.mm.yyyy")
        dt.Rows.Add("1.tblOrders.GridColVisible", "Note=0;Tags=0;Contract=0;TotalCalc=0")
        dt.Rows.Add("1.tblOrders.GridColMerge", "Customer")
        dt.Rows.Add("tblCustomers.Caption", "Клиенты")
        dt.Rows.Add("1.tblCustomers.LeftPanelFilters", "1|RegDate~City")
        ' Keys starting with 1. carry the user prefix. RenderToolbar builds its keys from the user
        ' ID, or from the role with PermissionsByRoles, so GridPage's defaults read
        ' 1.tblCustomers.ToolbarFullString.
        dt.Rows.Add("1.tblCustomers.ToolbarCaptionsVisible", "1")
        ' The entries are ~-joined nine-field lines for ParseToolbarButtonLine. Add comes before
        ' any Append entry, so RenderToolbar draws its fixed Add button instead. The MOVELAST
        ' entry is directly followed by UDB1, the case in which RenderToolbar inserts a separator.
        dt.Rows.Add("1.tblCustomers.ToolbarFullString", Join(New String() {
            "Add|ДОБАВИТЬ|Добавить|ADD|1|1|||",
            "Edit||Изменить|EDIT|1|1|||",
            "Delete||Удалить|DELETE|1|1|||",
            "DeleteAll||Удалить все|DELETEALL|0|1|||",
            "Separator1||||1|1|||",
            "Separator2||||1|1|||",
            "Refresh||Обновить|REFRESH|1|1|||",
            "DeleteFilters||Удалить все фильтры|DELETEFILTERS|1|1|||",
            "MoveLast||Последняя запись|MOVELAST|1|1|||",
            "UDB1|Форма|Открыть форму|Form|1|1|ShowForm|CustomerCard|",
            "UDB2|SQL|Выполнить SQL|Sql|1|1|ExecuteSQL|UPDATE tblCustomers SET City = 'Омск' WHERE ID = <ID>|",
            "UDB3|Заказ|Перейти к заказу|Go|1|1|GoToTableAndRecord|GoToTableAndRecord(tblOrders, <ID>)|",
            "UDB11|Гамма|Перейти к клиенту Гамма|Go|1|1|GoToTableAndRecord|GoToTableAndRecord(tblCustomers, 3)|",
            "UDB4|Письмо|Договор по шаблону|Doc|1|1|DocumentByTemplate|Template:=Letter.rtf, FileFormula:='Letter_' + [ID] + '.rtf', SaveFileNameInField:=Letter|",
            "UDB5|Почта|Отправить письмо|Mail|1|1|SendEmail|To:=client1@example.com; client2@example.com, Subject:=Привет, Body:=Здравствуйте!|",
            "UDB6|Отчет|Открыть отчет|Report|1|1|OpenReport|Report:=Customers, ShowForm:=1|",
            "UDB7|Карточка|Открыть карточку|Card|1|1|OpenDetailsForm|tblOrders, <ID>, False|",
            "UDB8|Таблица|Открыть таблицу|Table|1|1|OpenTable|tblOrders, Customer = Бета|",
            "UDB9|Сайт|Открыть сайт|Site|1|1|OpenSite|Url:=""http://localhost/customers/<ID>""|",
            "UDB10|Скрытая|Скрытая кнопка|Hidden|0|1|ShowForm|Hidden|"}, "~"))

        ' Entries are separated by ~ and hold |-separated fields. Query reads only the first
        ' field, the table name, and copies this whole string into its DataSet's extended
        ' properties.
        ds.Tables("tblOrders").ExtendedProperties("SubTables") = "tblOrderItems|Позиции|ID|OrderID|ID~tblCustomers|Клиент|ID|Name|Customer"
        Return ds
    End Function

    Private Function AddColumn(ByVal dt As DataTable, ByVal sName As String, ByVal oType As Type, ByVal sCaption As String) As DataColumn
        Dim oColumn As DataColumn = dt.Columns.Add(sName, oType)
        oColumn.Caption = sCaption
        Return oColumn
    End Function

    ''' <summary>A blank 1x1 GIF: the example's placeholder picture.</summary>
    Public Function BlankGif() As Byte()
        ' FromBase64String returns a new array on each call, so each order with a picture (i Mod 5
        ' = 1, that is orders 1, 6, 11, 16 and 21) gets its own bytes.
        Return Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")
    End Function

End Module
