''' <summary>
''' A short host of SupplierLibrary.Rules, standing in for the program's screens: it prepares
''' the archive and the signed-in user, runs each job once and shows Print's preview.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Makes the archive at Path from the schema scripts when the file is missing, with two
    ''' banks and two attributes of the entity (IdType 5, matched as a substring, and 1), points
    ''' the library and the SDK at it and grants the signed-in user read and write on the entity.
    ''' </summary>
    Public Sub Prepare(ByVal Path As String)
        Dim StringConnection = "Data Source=" & Path
        If Not File.Exists(Path) Then
            Dim CC As New CommandConnection(StringConnection)
            For Each Script In {"Archive.sql", "Sdk.sql"}
                Dim Command = CC.Connection.CreateCommand()
                Command.Transaction = CC.Transaction
                Command.CommandText = File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Script))
                Command.ExecuteNonQuery()
            Next
            Dim Banks As New Common_DataPLAN_BankDataTable
            Banks.Rows.Add(1, "Banca Uno")
            Banks.Rows.Add(2, "Banca Due")
            cmdInsert(Banks, CC)
            Dim Features As New DataTable("Feature_Entity_Default")
            Features.Columns.AddRange({New DataColumn("EntityName"), New DataColumn("IdFeature"), New DataColumn("IdType")})
            Features.Rows.Add(Setting.Common.EntityName, 1, 5)
            Features.Rows.Add(Setting.Common.EntityName, 2, 1)
            cmdInsert(Features, CC)
            CC.Transaction.Commit()
            CC.Connection.Close()
        End If
        Setting.Archive.StringConnection = StringConnection
        SdkStringConnection = StringConnection
        Grant(Setting.Common.EntityName, PermitionType.CanRead)
        Grant(Setting.Common.EntityName, PermitionType.CanWrite)
    End Sub

    ''' <summary>A one-row record, as a screen fills it in.</summary>
    Public Function Record(ByVal Name As String, ByVal FiscalCode As String, ByVal Address As String, ByVal IdBank As Long) As EntityDataTable
        Dim DT As New EntityDataTable
        DT.Rows.Add(DT.NewRow())
        DT.Rows(0)(DT.NameColumn) = Name
        DT.Rows(0)(DT.NameCompleteColumn) = Name
        DT.Rows(0)(DT.FiscalCodeColumn) = FiscalCode
        DT.Rows(0)(DT.AddressCompleteColumn) = Address
        DT.Rows(0)(DT.IdBankColumn) = IdBank
        Return DT
    End Function

    ''' <summary>The entity's attribute list with the given values, in the order of IdFeature.</summary>
    Public Function Attributes(ByVal ParamArray Values() As String) As Feature_Entity_DefaultDataTable
        Dim DT = New Entity.SearchFilter().Feature
        For Index As Integer = 0 To Values.Length - 1
            DT.Rows(Index)(DT.FeatureValueColumn) = Values(Index)
        Next
        Return DT
    End Function

    Private Function Names(ByVal DT As EntityDataTable) As String
        Return String.Join(", ", DT.Rows.Cast(Of DataRow).Select(Function(Row) Row(DT.NameCompleteColumn)))
    End Function

    Sub Main()
        Prepare(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Archive.db"))

        Dim IdRossi = Entity.AddNew(Record("Rossi Forniture", "RSSMRA80A01H501U", "Via Roma 1, Milano", 1), Attributes("rosso"))
        Dim IdBianchi = Entity.AddNew(Record("Bianchi Forniture", "BNCLGU75B02F205X", "Corso Italia 5, Torino", 2), Attributes("blu"))
        Console.WriteLine("AddNew: " & IdRossi & ", " & IdBianchi)

        Console.WriteLine("GetList(Name = Forniture): " & Names(Entity.GetList(New Entity.SearchFilter With {.Name = "Forniture"})))
        Console.WriteLine("GetList(attribute 1 = ross): " & Names(Entity.GetList(New Entity.SearchFilter With {.Feature = Attributes("ross")})))

        Dim DT = Entity.GetSingle(IdRossi)
        DT.Rows(0)(DT.PhoneOfficeColumn) = "02 1234567"
        Entity.Modify(DT, Attributes("verde"))
        Console.WriteLine("Modify: PhoneOffice = " & Entity.GetSingle(IdRossi).Rows(0)("PhoneOffice"))

        Entity.Trash(IdRossi)
        Console.WriteLine("Trash: " & Names(Entity.GetList(New Entity.SearchFilter)))
        Entity.UnTrash(IdRossi)
        Console.WriteLine("UnTrash: " & Names(Entity.GetList(New Entity.SearchFilter)))

        For Each Row As Entity_HistoryRow In Entity.GetHistoryList(IdRossi).Rows
            Console.WriteLine("GetHistoryList: " & Row.HistoryAction & ", " & Row.Bank)
        Next

        Entity.Delete(IdBianchi)
        Console.WriteLine("Delete: GetSingle gives " & Entity.GetSingle(IdBianchi).Rows.Count & " rows")

        Dim Parent As New Form With {.IsMdiContainer = True, .Text = "SupplierLibrary.Rules", .Width = 1000, .Height = 600}
        AddHandler Parent.Shown, Sub() Entity.Print(Entity.GetList(New Entity.SearchFilter), Parent)
        Application.Run(Parent)
    End Sub

End Module
