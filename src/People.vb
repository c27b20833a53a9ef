Namespace Global.SupplierLibrary.Data

    ''' <summary>
    ''' Typed tables of the library's archive (src/Archive.sql). String columns default to ""
    ''' and IdBank to 0, as the rules compare them without a DBNull test.
    ''' </summary>
    Public Class People
        Inherits DataSet

        ''' <summary>
        ''' The column defaults to "", so a row made with NewRow reads "" instead of DBNull until it
        ''' is set.
        ''' </summary>
        Private Shared Function Text(ByVal Columns As DataColumnCollection, ByVal Name As String) As DataColumn
            Dim Column = Columns.Add(Name, GetType(String))
            Column.DefaultValue = String.Empty
            Return Column
        End Function

        ''' <summary>
        ''' Member initializers run after the DataTable base constructor, so Columns already exists.
        ''' The columns take the order in which they are declared here, and that order sets the
        ''' column order of the INSERT and UPDATE statements built from this table.
        ''' </summary>
        Public Class EntityDataTable
            Inherits DataTable
            ''' <summary>
            ''' In memory this AutoIncrement column numbers new rows itself. cmdInsert leaves
            ''' AutoIncrement columns out, so the archive assigns the stored Id.
            ''' </summary>
            Public ReadOnly Property IdColumn As DataColumn = Columns.Add("Id", GetType(Long))
            Public ReadOnly Property NameColumn As DataColumn = Text(Columns, "Name")
            Public ReadOnly Property NameCompleteColumn As DataColumn = Text(Columns, "NameComplete")
            Public ReadOnly Property AddressCompleteColumn As DataColumn = Text(Columns, "AddressComplete")
            ''' <summary>
            ''' DateBirth has no default, so it stays DBNull until it is set, unlike the text
            ''' columns.
            ''' </summary>
            Public ReadOnly Property DateBirthColumn As DataColumn = Columns.Add("DateBirth", GetType(Date))
            Public ReadOnly Property FiscalCodeColumn As DataColumn = Text(Columns, "FiscalCode")
            Public ReadOnly Property PIVAColumn As DataColumn = Text(Columns, "PIVA")
            Public ReadOnly Property PhoneHomeColumn As DataColumn = Text(Columns, "PhoneHome")
            Public ReadOnly Property PhoneOfficeColumn As DataColumn = Text(Columns, "PhoneOffice")
            Public ReadOnly Property PhoneMobileColumn As DataColumn = Text(Columns, "PhoneMobile")
            Public ReadOnly Property PhoneFaxColumn As DataColumn = Text(Columns, "PhoneFax")
            Public ReadOnly Property EmailColumn As DataColumn = Text(Columns, "Email")
            Public ReadOnly Property WebColumn As DataColumn = Text(Columns, "Web")
            Public ReadOnly Property IdBankColumn As DataColumn = Columns.Add("IdBank", GetType(Long))
            Public ReadOnly Property IsTrashedColumn As DataColumn = Columns.Add("IsTrashed", GetType(Boolean))

            ''' <summary>
            ''' The primary key on Id is the key that cmdModify puts in its WHERE clause. IdBank 0
            ''' stands for no bank, and IsTrashed starts False, so a new record is not trashed.
            ''' </summary>
            Public Sub New()
                MyBase.New("Entity")
                IdColumn.AutoIncrement = True
                PrimaryKey = {IdColumn}
                IdBankColumn.DefaultValue = 0L
                IsTrashedColumn.DefaultValue = False
            End Sub

            ''' <summary>
            ''' This override and NewRowFromBuilder together make NewRow, Load and Fill create
            ''' EntityRow objects, so the table's rows can be cast to EntityRow, as the tests do.
            ''' </summary>
            Protected Overrides Function GetRowType() As Type
                Return GetType(EntityRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
                Return New EntityRow(Builder)
            End Function
        End Class

        Public Class EntityRow
            Inherits DataRow

            Friend Sub New(ByVal Builder As DataRowBuilder)
                MyBase.New(Builder)
            End Sub

            ''' <summary>
            ''' Me("Id") gives an Object that is converted to Long on return. A DBNull Id would
            ''' throw InvalidCastException.
            ''' </summary>
            Public ReadOnly Property Id As Long
                Get
                    Return Me("Id")
                End Get
            End Property
        End Class

        ''' <summary>
        ''' One history entry a change; HistoryAction and Bank are filled in by GetHistoryList.
        ''' </summary>
        Public Class Entity_HistoryDataTable
            Inherits DataTable
            ''' <summary>
            ''' This table has no primary key, so cmdModify, which reads PrimaryKey(0), cannot be
            ''' used on it.
            ''' </summary>
            Public ReadOnly Property IdColumn As DataColumn = Columns.Add("Id", GetType(Long))
            Public ReadOnly Property IdBankColumn As DataColumn = Columns.Add("IdBank", GetType(Long))
            ''' <summary>
            ''' This holds the integer code of Trash.ActionType that AddHistory writes, for example
            ''' 3 for Trash.
            ''' </summary>
            Public ReadOnly Property HistoryIdActionColumn As DataColumn = Columns.Add("HistoryIdAction", GetType(Integer))
            Public ReadOnly Property HistoryActionColumn As DataColumn = Text(Columns, "HistoryAction")
            Public ReadOnly Property BankColumn As DataColumn = Text(Columns, "Bank")

            Public Sub New()
                MyBase.New("Entity_History")
            End Sub

            Protected Overrides Function GetRowType() As Type
                Return GetType(Entity_HistoryRow)
            End Function

            ''' <summary>
            ''' Makes NewRow, Load and Fill create Entity_HistoryRow objects, so the rows can be
            ''' cast to that type.
            ''' </summary>
            Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
                Return New Entity_HistoryRow(Builder)
            End Function
        End Class

        Public Class Entity_HistoryRow
            Inherits DataRow

            Friend Sub New(ByVal Builder As DataRowBuilder)
                MyBase.New(Builder)
            End Sub

            Public ReadOnly Property IdBank As Long
                Get
                    Return Me("IdBank")
                End Get
            End Property

            Public ReadOnly Property HistoryIdAction As Integer
                Get
                    Return Me("HistoryIdAction")
                End Get
            End Property

            ''' <summary>
            ''' Unlike IdBank and HistoryIdAction, this property and Bank have setters, so the text
            ''' can be written into each row after the rows are read.
            ''' </summary>
            Public Property HistoryAction As String
                Get
                    Return Me("HistoryAction")
                End Get
                Set(ByVal Value As String)
                    Me("HistoryAction") = Value
                End Set
            End Property

            Public Property Bank As String
                Get
                    Return Me("Bank")
                End Get
                Set(ByVal Value As String)
                    Me("Bank") = Value
                End Set
            End Property
        End Class

    End Class

End Namespace
