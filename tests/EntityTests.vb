''' <summary>
''' The jobs of module Entity on a new archive each test, prepared as the example host does.
''' Records: A (bank 1, attributes "rosso scuro" and "78") and B (bank 2, "rosso" and "8").
''' </summary>
Public Class EntityTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own archive and its own two
    ''' records.
    ''' </summary>
    Private ReadOnly IdA, IdB As Long

    Public Sub New()
        ' A new Guid file name means the file never exists yet, so Prepare runs the schema scripts
        ' and seeds the banks and the two attributes again.
        Prepare(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".db"))
        Dim A = Program.Record("Rossi Forniture", "RSSMRA80A01H501U", "Via Roma 1", 1)
        ' Each entry is "Column=Value". The string is converted to the column's type, so
        ' "1980-01-15" is stored in DateBirth as a Date.
        For Each Field In {"PIVA=01234567890", "Email=info@rossi.it", "Web=www.rossi.it", "DateBirth=1980-01-15",
                           "PhoneHome=0611", "PhoneOffice=0622", "PhoneMobile=3333", "PhoneFax=0644"}
            A.Rows(0)(Field.Split("="c)(0)) = Field.Split("="c)(1)
        Next
        ' Attributes fills the rows in IdFeature order, so "rosso scuro" goes to attribute 1 and
        ' "78" to attribute 2.
        IdA = Entity.AddNew(A, Attributes("rosso scuro", "78"))
        IdB = Entity.AddNew(Program.Record("Bianchi Srl", "BNCLGU75B02F205X", "Corso Italia 5", 2), Attributes("rosso", "8"))
    End Sub

    Private Shared Function Ids(ByVal DT As EntityDataTable) As Long()
        Return DT.Rows.Cast(Of EntityRow).Select(Function(Row) Row.Id).ToArray
    End Function

    ''' <summary>
    ''' Opens its own connection, only reads, and closes without a commit, so nothing is lost. The
    ''' values come back in the order the rows are read.
    ''' </summary>
    Private Shared Function StoredValues(ByVal Id As Long) As String()
        Dim CC As New CommandConnection(Setting.Archive.StringConnection)
        Dim Values = Feature.GetList(Id, CC).Rows.Cast(Of Feature_Entity_DefaultRow).Select(Function(Row) Row.FeatureValue).ToArray
        CC.Connection.Close()
        Return Values
    End Function

    <Fact>
    Public Sub AddNew_StoresRecordAndAttributes_AndRefusesMissingFields()
        Assert.NotEqual(IdA, IdB)
        Assert.Equal({"rosso scuro", "78"}, StoredValues(IdA))
        ' A record whose name and fiscal code are both empty is refused with the fiscal code
        ' message, and the next call shows that the name check comes second. The list check below
        ' shows that neither refused record was stored.
        Assert.Equal("E' necessario inserire il codice fiscale.",
                     Assert.Throws(Of Exception)(Sub() Entity.AddNew(Program.Record("", "", "", 0), Attributes())).Message)
        Assert.Equal("E' necessario inserire almeno il nome.",
                     Assert.Throws(Of Exception)(Sub() Entity.AddNew(Program.Record("", "VRDGPP", "", 0), Attributes())).Message)
        Assert.Equal({IdA, IdB}, Ids(Entity.GetList("")))
    End Sub

    <Fact>
    Public Sub GetSingle_And_GetListByCondition()
        Assert.Equal("BNCLGU75B02F205X", Entity.GetSingle(IdB).Rows(0)("FiscalCode"))
        ' An Id with no record gives an empty table, not an exception.
        Assert.Empty(Entity.GetSingle(IdB + 1).Rows)
        ' The condition is appended to the SQL as it stands, so it must begin with a space and its
        ' own WHERE.
        Assert.Equal({IdB}, Ids(Entity.GetList(" WHERE IdBank = 2")))
    End Sub

    <Fact>
    Public Sub GetList_MatchesEachFieldOfTheFilter_AndLeavesTrashedOut()
        ' Each filter field alone must find only A. For example, "ossi F" is inside "Rossi
        ' Forniture" but not "Bianchi Srl". Phone looks in all four phone columns: 611 is in
        ' PhoneHome "0611", 622 in PhoneOffice "0622", 333 in PhoneMobile "3333" and 644 in
        ' PhoneFax "0644".
        For Each Search In {New Entity.SearchFilter With {.Name = "ossi F"}, New Entity.SearchFilter With {.Address = "Roma"},
                            New Entity.SearchFilter With {.Email = "@rossi"}, New Entity.SearchFilter With {.Web = "rossi."},
                            New Entity.SearchFilter With {.PIVA = "4567"}, New Entity.SearchFilter With {.FiscalCode = "RSSMRA80A01H501U"},
                            New Entity.SearchFilter With {.IdBank = "1"}, New Entity.SearchFilter With {.DateBirth = "1980-01-15"},
                            New Entity.SearchFilter With {.Phone = "611"}, New Entity.SearchFilter With {.Phone = "622"},
                            New Entity.SearchFilter With {.Phone = "333"}, New Entity.SearchFilter With {.Phone = "644"}}
            Assert.Equal({IdA}, Ids(Entity.GetList(Search)))
        Next
        ' The whole fiscal code matched above, but a prefix of it matches nothing.
        Assert.Empty(Entity.GetList(New Entity.SearchFilter With {.FiscalCode = "RSSMRA80"}).Rows)
        Entity.Trash(IdA)
        Assert.Empty(Entity.GetList(New Entity.SearchFilter With {.Name = "Rossi"}).Rows)
    End Sub

    <Fact>
    Public Sub GetList_KeepsRecordsThatMatchEveryFilledAttribute()
        ' The rows are the two attributes seeded by Prepare, in IdFeature order.
        Assert.Equal({1L, 2L}, New Entity.SearchFilter().Feature.Rows.Cast(Of Feature_Entity_DefaultRow).Select(Function(Row) Row.IdFeature))
        Assert.Equal({IdA, IdB}, Ids(Entity.GetList(New Entity.SearchFilter)))
        ' Attribute 1 is matched as a substring: "scuro" is inside A's "rosso scuro" only.
        Assert.Equal({IdA}, Ids(Entity.GetList(New Entity.SearchFilter With {.Feature = Attributes("scuro")})))
        Dim OnlySecond = Attributes("", "8")
        OnlySecond.Rows.RemoveAt(0)
        ' C stores only attribute 2, with the value "8".
        Dim IdC = Entity.AddNew(Program.Record("Verdi", "VRDGPP", "", 0), OnlySecond)
        ' The empty attribute 1 is ignored. Attribute 2 must equal "8" exactly: B and C match,
        ' while A's "78" does not.
        Assert.Equal({IdB, IdC}, Ids(Entity.GetList(New Entity.SearchFilter With {.Feature = Attributes("", "8")})))
        ' "scuro" matches only A and "8" matches only B, so no record matches both filled
        ' attributes.
        Assert.Empty(Entity.GetList(New Entity.SearchFilter With {.Feature = Attributes("scuro", "8")}).Rows)
    End Sub

    <Fact>
    Public Sub Modify_StoresFields_AndReplacesAttributes()
        Dim DT = Entity.GetSingle(IdA)
        DT.Rows(0)("Email") = "nuovo@rossi.it"
        Entity.Modify(DT, Attributes("verde"))
        Assert.Equal("nuovo@rossi.it", Entity.GetSingle(IdA).Rows(0)("Email"))
        ' Attributes("verde") also carries attribute 2 with the value "", and that empty value is
        ' stored too.
        Assert.Equal({"verde", ""}, StoredValues(IdA))
        ' An empty attribute table leaves the record with no stored attributes.
        Entity.Modify(DT, New Feature_Entity_DefaultDataTable)
        Assert.Empty(StoredValues(IdA))
    End Sub

    <Fact>
    Public Sub Trash_UnTrash_And_Delete()
        Entity.Trash(IdA)
        Assert.Equal({IdB}, Ids(Entity.GetList(New Entity.SearchFilter)))
        Entity.UnTrash(IdA)
        Assert.Equal({IdA, IdB}, Ids(Entity.GetList(New Entity.SearchFilter)))
        Entity.Delete(IdA)
        Assert.Equal({IdB}, Ids(Entity.GetList("")))
    End Sub

    <Fact>
    Public Sub GetHistoryList_GivesEachActionAndBank()
        ' The history shows AddNew, Modify, Trash and UnTrash in that order, each with bank 1,
        ' which Prepare seeds as "Banca Uno".
        Entity.Modify(Entity.GetSingle(IdA), Attributes())
        Entity.Trash(IdA)
        Entity.UnTrash(IdA)
        Dim History = Entity.GetHistoryList(IdA).Rows.Cast(Of Entity_HistoryRow)
        Assert.Equal({"Inserito", "Modificato", "Cestinato", "Ripristinato"}, History.Select(Function(Row) Row.HistoryAction))
        Assert.All(History, Sub(Row) Assert.Equal("Banca Uno", Row.Bank))
        ' Bank 9 is not in the bank table and gives "Non presente", while bank 0 gives "".
        Dim Unknown = Entity.AddNew(Program.Record("Verdi", "VRDGPP", "", 9), Attributes())
        Assert.Equal("Non presente", CType(Entity.GetHistoryList(Unknown).Rows(0), Entity_HistoryRow).Bank)
        Dim NoBank = Entity.AddNew(Program.Record("Neri", "NRENNN", "", 0), Attributes())
        Assert.Equal("", CType(Entity.GetHistoryList(NoBank).Rows(0), Entity_HistoryRow).Bank)
    End Sub

    <Fact>
    Public Sub CallsWithoutPermission_AreRefused()
        ' Without write permission, Trash is refused while reads still work. Without read
        ' permission, reads are refused too.
        Revoke(Setting.Common.EntityName, PermitionType.CanWrite)
        Assert.Throws(Of UnauthorizedAccessException)(Sub() Entity.Trash(IdA))
        Assert.Equal({IdA, IdB}, Ids(Entity.GetList(New Entity.SearchFilter)))
        Revoke(Setting.Common.EntityName, PermitionType.CanRead)
        Assert.Throws(Of UnauthorizedAccessException)(Sub() Entity.GetSingle(IdA))
    End Sub

    <Fact>
    Public Sub Print_ShowsTheRecordsInAChildOfTheMdiParent()
        Using Parent As New Form With {.IsMdiContainer = True}
            Parent.Show()
            Entity.Print(Entity.GetList(""), Parent)
            Dim Child = Parent.MdiChildren.Single
            Assert.Equal(Setting.Common.EntityDescription, Child.Text)
            ' The ListView is named after the report's data set, and each item's text is that
            ' row's first field.
            Dim List = CType(Child.Controls("People_Entity"), ListView)
            Assert.Equal({"Rossi Forniture", "Bianchi Srl"}, List.Items.Cast(Of ListViewItem).Select(Function(Item) Item.Text))
        End Using
    End Sub
End Class
