' Stand-in for the SDK's common rules and typed tables (DataPLAN_SDK.Rules.Common and
' DataPLAN_SDK.Data.Common): history entries, attribute definitions and banks, read from
' the SDK's own tables (stubs/Sdk.sql).

Namespace Global.DataPLAN_SDK.Data

    Public Class Common
        Inherits DataSet

        Public Class Feature_Entity_DefaultDataTable
            Inherits DataTable
            Public ReadOnly Property IdFeatureColumn As DataColumn = Columns.Add("IdFeature", GetType(Long))
            Public ReadOnly Property IdTypeColumn As DataColumn = Columns.Add("IdType", GetType(Long))
            Public ReadOnly Property FeatureValueColumn As DataColumn = Columns.Add("FeatureValue", GetType(String))

            Public Sub New()
                MyBase.New("Feature_Entity_Default")
                FeatureValueColumn.DefaultValue = String.Empty
            End Sub

            Protected Overrides Function GetRowType() As Type
                Return GetType(Feature_Entity_DefaultRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
                Return New Feature_Entity_DefaultRow(Builder)
            End Function
        End Class

        Public Class Feature_Entity_DefaultRow
            Inherits DataRow

            Friend Sub New(ByVal Builder As DataRowBuilder)
                MyBase.New(Builder)
            End Sub

            Public ReadOnly Property IdFeature As Long
                Get
                    Return Me("IdFeature")
                End Get
            End Property

            Public ReadOnly Property IdType As Long
                Get
                    Return Me("IdType")
                End Get
            End Property

            Public ReadOnly Property FeatureValue As String
                Get
                    Return Me("FeatureValue")
                End Get
            End Property
        End Class

        Public Class Common_DataPLAN_BankDataTable
            Inherits DataTable
            Public ReadOnly Property IdColumn As DataColumn = Columns.Add("Id", GetType(Long))
            Public ReadOnly Property NameCompleteColumn As DataColumn = Columns.Add("NameComplete", GetType(String))

            Public Sub New()
                MyBase.New("Common_DataPLAN_Bank")
            End Sub
        End Class
    End Class

End Namespace

Namespace Global.DataPLAN_SDK.Rules.Common

    Public Module Trash
        Public Enum ActionType
            Inserted = 1
            Updated
            Trash
            UnTrash
        End Enum

        Public Function GetActionTypeString(ByVal IdAction As Integer) As String
            Select Case IdAction
                Case ActionType.Inserted : Return "Inserito"
                Case ActionType.Updated : Return "Modificato"
                Case ActionType.Trash : Return "Cestinato"
                Case ActionType.UnTrash : Return "Ripristinato"
            End Select
            Return String.Empty
        End Function

        ''' <summary>Copies the first row of DT into DT.TableName_History, with the action
        ''' and the time of the change.</summary>
        Public Sub AddHistory(ByVal DT As DataTable, ByVal Action As ActionType, ByVal CC As CommandConnection)
            Dim Names = DT.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName).ToList
            Dim Values = Names.Select(Function(N) DT.Rows(0)(N)).Concat({CInt(Action), Date.Now}).ToArray
            Names.AddRange({"HistoryIdAction", "HistoryDate"})
            NewCommand("INSERT INTO " & DT.TableName & "_History (" & String.Join(",", Names) & ") VALUES (" &
                String.Join(",", Names.Select(Function(N) "?")) & ")", CC, Values).ExecuteNonQuery()
        End Sub
    End Module

    Public Module Feature_Entity_Default
        ''' <summary>The attributes defined for the entity, each with an empty value. Without a
        ''' connection it opens its own on the SDK's archive.</summary>
        Public Function GetList(ByVal EntityName As String, ByVal CC As CommandConnection) As Data.Common.Feature_Entity_DefaultDataTable
            Dim Own As Boolean = CC Is Nothing
            If Own Then CC = New CommandConnection(SdkStringConnection)
            Try
                Return cmdSelect(New Data.Common.Feature_Entity_DefaultDataTable,
                    "SELECT IdFeature, IdType FROM Feature_Entity_Default WHERE EntityName = ? ORDER BY IdFeature", CC, EntityName)
            Finally
                If Own Then CC.Connection.Close()
            End Try
        End Function
    End Module

    Public Module Common_DataPLAN_Bank
        Public Function GetList() As Data.Common.Common_DataPLAN_BankDataTable
            Dim CC As New CommandConnection(SdkStringConnection)
            Try
                Return cmdSelect(New Data.Common.Common_DataPLAN_BankDataTable, "SELECT Id, NameComplete FROM Common_DataPLAN_Bank", CC)
            Finally
                CC.Connection.Close()
            End Try
        End Function
    End Module

End Namespace
