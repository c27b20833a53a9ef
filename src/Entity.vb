' Reads and writes a person record and its feature values: validation, insert, update, soft trash
' and restore, hard delete, change history, filtered search and report preview. Each data method
' first checks a read or write permission, then either works on the CommandConnection it was given
' or opens its own. It commits, rolls back and closes only a connection it opened itself, so
' callers can chain several calls into one transaction by passing the same connection along.
' AddNew, Modify, Trash and UnTrash also record a history entry through AddHistory. Searches build
' a WHERE clause that the Condition overload of GetList appends to a SELECT, and GetSingle goes
' through that same overload.
Imports DataPLAN_SDK.Data.Common
Imports DataPLAN_SDK.Rules.Common
Imports DataPLAN_SDK.Rules.Security
Imports SupplierLibrary.Data.People
Imports DataPLAN_SDK.Rules.DataAccess
Imports DataPLAN_SDK.Rules

Partial Public Module Entity
    Public Class SearchFilter
        ''' <summary>
        ''' Each field left as an empty string adds no condition to the search in GetList(filter).
        ''' </summary>
        Public Name As String = String.Empty
        Public Address As String = String.Empty
        Public DateBirth As String = String.Empty
        Public FiscalCode As String = String.Empty
        Public PIVA As String = String.Empty
        Public Phone As String = String.Empty
        Public Email As String = String.Empty
        Public Web As String = String.Empty
        Public IdBank As String = String.Empty
        ''' <summary>
        ''' Evaluated for every new SearchFilter, so each instance loads its own copy of the
        ''' entity's default feature list. GetList treats each row with a non-empty FeatureValue as
        ''' a feature the result must match.
        ''' </summary>
        Public Feature As Feature_Entity_DefaultDataTable = DataPLAN_SDK.Rules.Common.Feature_Entity_Default.GetList(Setting.Common.EntityName, Nothing)
    End Class

    ''' <summary>
    ''' Checks only row 0 and needs at least one row. A DBNull cell converts to an empty string
    ''' through ToString, so a missing fiscal code or name fails the same way as a blank one.
    ''' </summary>
    Friend Sub Validated(ByVal DT As EntityDataTable)
        Dim oRow As DataRow = DT.Rows(0)

        'Controllo sul Codice Fiscale
        If (oRow(DT.FiscalCodeColumn).ToString = String.Empty) Then
            Throw New Exception("E' necessario inserire il codice fiscale.")
        End If

        'Controllo sul Name
        If (oRow(DT.NameColumn).ToString = String.Empty) Then
            Throw New Exception("E' necessario inserire almeno il nome.")
        End If

    End Sub

    ''' <summary>
    ''' Returns the new Id from cmdInsert. The permission check and Validated run before the Try
    ''' block, so a denial or an invalid row throws before any connection is opened.
    ''' </summary>
    Friend Function AddNew(ByVal DT As EntityDataTable, ByVal DT_Feature As Feature_Entity_DefaultDataTable, Optional ByVal CommandConnection As CommandConnection = Nothing) As Long
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanWrite)
        Validated(DT)

        Dim LocalConnection As Boolean = False
        Dim Result As Long

        Try

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New CommandConnection(Setting.Archive.StringConnection)
            End If

            Result = cmdInsert(DT, CommandConnection, True)
            ' The Id is written back into row 0 before AddHistory so that the history entry
            ' carries the newly assigned key.
            DT.Rows(0).Item(DT.IdColumn) = Result

            ' Trash mgmt
            AddHistory(DT, DataPLAN_SDK.Rules.Common.Trash.ActionType.Inserted, CommandConnection)

            For Each oRow As Feature_Entity_DefaultRow In DT_Feature.Rows
                ' Feature rows are inserted under the new Id inside the same transaction, so a
                ' failure here also rolls back the entity insert when the connection is local.
                Feature.AddNew(Result, oRow.IdFeature, oRow.FeatureValue, CommandConnection)
            Next

            ' Only the method that opened the connection commits it. A caller that passed a
            ' connection keeps control of the whole transaction.
            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Updates the stored row rather than the caller's table: it reloads the record by Id, copies
    ''' the incoming values over it and saves that copy.
    ''' </summary>
    Friend Sub Modify( _
        ByVal DT_M As EntityDataTable, _
        ByVal DT_Feature As Feature_Entity_DefaultDataTable, _
        Optional ByVal CommandConnection As CommandConnection = Nothing)

        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanWrite)
        Validated(DT_M)

        Dim LocalConnection As Boolean = False

        Try

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If

            ' The Id comes from row 0 of DT_M, so that row must already hold the key of an
            ' existing record.
            Dim Id As Long = DT_M.Rows(0).Item(DT_M.IdColumn)
            ' The read uses the same connection, so it takes part in the caller's transaction when
            ' one was passed.
            Dim DT_OLD As EntityDataTable = Rules.Entity.GetSingle(Id, CommandConnection)

            For Each DCL As DataColumn In DT_OLD.Columns
                ' Columns are matched by Caption, so DT_M must contain every column of the stored
                ' table. Each stored value is overwritten, including Id and IsTrashed.
                DT_OLD.Rows(0).Item(DCL.Caption) = DT_M.Rows(0).Item(DCL.Caption)
            Next

            cmdModify(DT_OLD, CommandConnection)
            AddHistory(DT_OLD, DataPLAN_SDK.Rules.Common.Trash.ActionType.Updated, CommandConnection)

            ' Called with the entity Id before the loop reinserts every row of DT_Feature.
            Rules.Feature.Delete(Id, CommandConnection)

            For Each oRow As Feature_Entity_DefaultRow In DT_Feature.Rows
                Feature.AddNew(Id, oRow.IdFeature, oRow.FeatureValue, CommandConnection)
            Next

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Soft delete: the record stays in the table with IsTrashed set, and the filtered search hides
    ''' it because it always adds IsTrashed=FALSE.
    ''' </summary>
    Friend Sub Trash(ByVal Id As Integer, Optional ByVal CommandConnection As CommandConnection = Nothing)
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanWrite)

        Dim LocalConnection As Boolean = False

        Try

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If

            'Cambia lo stato
            'Riprende tutti i dati e poi setta solo i valori che gli interessano
            Dim DT As EntityDataTable = GetSingle(Id, CommandConnection)
            ' If no record has this Id, GetSingle returns an empty table, so Rows(0) throws and a
            ' local transaction is rolled back.
            DT.Rows(0).Item(DT.IsTrashedColumn) = True
            ' The whole reloaded row is saved back, so only IsTrashed changes.
            cmdModify(DT, CommandConnection)

            ' Trash mgmt
            AddHistory(DT, DataPLAN_SDK.Rules.Common.Trash.ActionType.Trash, CommandConnection)

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Reverses Trash by clearing IsTrashed on the reloaded row, and records an UnTrash history
    ''' entry.
    ''' </summary>
    Friend Sub UnTrash(ByVal Id As Integer, Optional ByVal CommandConnection As CommandConnection = Nothing)
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanWrite)

        Dim LocalConnection As Boolean = False

        Try

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If

            'Cambia lo stato
            'Riprende tutti i dati e poi setta solo i valori che gli interessano
            Dim DT As EntityDataTable = GetSingle(Id, CommandConnection)
            DT.Rows(0).Item(DT.IsTrashedColumn) = False
            cmdModify(DT, CommandConnection)

            ' Trash mgmt
            AddHistory(DT, DataPLAN_SDK.Rules.Common.Trash.ActionType.UnTrash, CommandConnection)

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Hard delete by Id through cmdDelete. Unlike Trash, it records no history entry and, in this
    ''' code, touches no feature rows.
    ''' </summary>
    Friend Sub Delete(ByVal Id As Integer, Optional ByVal CommandConnection As CommandConnection = Nothing)
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanWrite)

        Dim LocalConnection As Boolean = False

        Try

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If

            ' An empty table instance is created only to supply the table name and the Id column
            ' caption for the WHERE clause.
            Dim DT As New EntityDataTable

            cmdDelete(DT.TableName, " WHERE " & DT.IdColumn.Caption & " = " & Id, CommandConnection)

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other methods, it takes no connection argument and always opens, commits and
    ''' closes its own.
    ''' </summary>
    Public Function GetHistoryList(ByVal id As Long) As Entity_HistoryDataTable
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanRead)

        Dim CommandConnection As New CommandConnection(Setting.Archive.StringConnection)

        Try
            Dim SQL As String
            Dim DT_ = New Entity_HistoryDataTable
            SQL = "SELECT * FROM " & DT_.TableName & " WHERE " & DT_.TableName & "." & DT_.IdColumn.Caption & "=" & id
            DT_ = cmdSelect(DT_, SQL, CommandConnection)

            ' The bank list is loaded once, before the loop, instead of once per history row.
            Dim DT_Bank = DataPLAN_SDK.Rules.Common.Common_DataPLAN_Bank.GetList
            For Each oRow As Entity_HistoryRow In DT_.Rows

                ' Turns the stored numeric action id into its display text for each history row.
                oRow.HistoryAction = DataPLAN_SDK.Rules.Common.Trash.GetActionTypeString(oRow.HistoryIdAction)

                ' Rows with an IdBank of zero or less keep Bank unset.
                If oRow.IdBank > 0 Then
                    Try
                        ' DataTable.Select returns an empty array when no bank has this Id.
                        ' Indexing (0) then throws, and the catch writes the placeholder text
                        ' instead.
                        oRow.Bank = DT_Bank.Select(DT_Bank.IdColumn.Caption & "=" & oRow.IdBank)(0).Item(DT_Bank.NameCompleteColumn.Caption)
                    Catch ex As Exception
                        oRow.Bank = "Non presente"
                    End Try
                End If

            Next

            CommandConnection.Transaction.Commit()
            GetHistoryList = DT_

        Catch ex As Exception
            CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            CommandConnection.Connection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example,
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    ''' <summary>
    ''' Runs in two stages: a SQL WHERE clause built from the non-empty text fields, then an
    ''' in-memory pass that drops entities whose stored features don't match every feature value set
    ''' in the filter.
    ''' </summary>
    Public Function GetList(ByVal filter As SearchFilter, Optional ByVal CommandConnection As CommandConnection = Nothing) As EntityDataTable
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanRead)

        Dim LocalConnection As Boolean = False
        Dim DT As EntityDataTable


        Try

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If
            Dim DT_ = New EntityDataTable

            Dim Condition As String = String.Empty
            If filter.Name <> "" Then _
                Condition &= " AND " & DT_.NameCompleteColumn.Caption & " Like '%' & '" & SqlText(filter.Name) & "' & '%'"

            If filter.Address <> "" Then _
                 Condition &= " AND " & DT_.AddressCompleteColumn.Caption & " Like '%' & '" & SqlText(filter.Address) & "' & '%'"

            If filter.DateBirth <> "" Then _
                 Condition &= " AND " & DT_.DateBirthColumn.Caption & " = #" & Replace(filter.DateBirth, "#", "") & "#"

            If filter.Email <> "" Then _
                 Condition &= " AND " & DT_.EmailColumn.Caption & " Like '%' & '" & SqlText(filter.Email) & "' & '%'"

            If filter.Web <> "" Then _
                 Condition &= " AND " & DT_.WebColumn.Caption & " Like '%' & '" & SqlText(filter.Web) & "' & '%'"

            If filter.FiscalCode <> "" Then _
                 Condition &= " AND " & DT_.FiscalCodeColumn.Caption & " = '" & SqlText(filter.FiscalCode) & "'"

            ' CLng throws on non-numeric text. The catch below then rolls back a local transaction
            ' and rethrows.
            If filter.IdBank <> "" Then _
                 Condition &= " AND " & DT_.IdBankColumn.Caption & " = " & CLng(filter.IdBank)

            If filter.Phone <> "" Then _
                 Condition &= " AND (" & DT_.PhoneHomeColumn.Caption & " Like '%' & '" & SqlText(filter.Phone) & "' & '%' OR " & _
                 DT_.PhoneOfficeColumn.Caption & " Like '%' & '" & SqlText(filter.Phone) & "' & '%' OR " &
                 DT_.PhoneMobileColumn.Caption & " Like '%' & '" & SqlText(filter.Phone) & "' & '%' OR " &
                 DT_.PhoneFaxColumn.Caption & " Like '%' & '" & SqlText(filter.Phone) & "' & '%')"

            If filter.PIVA <> "" Then _
                 Condition &= " AND " & DT_.PIVAColumn.Caption & " Like '%' & '" & SqlText(filter.PIVA) & "' & '%'"

            ' Mid from position 6 skips the first five characters, which are " AND ", and the same
            ' prefix is put back. For example, " AND Email Like x" comes out unchanged. It is then
            ' joined after IsTrashed=FALSE on the next line.
            If Condition.Length > 0 Then Condition = " AND " & Mid(Condition, 6, Condition.Length)
            Condition = " WHERE " & DT_.IsTrashedColumn.Caption & "=FALSE" & Condition

            DT = GetList(Condition, CommandConnection)

            ' Collects the filter features that hold a value. If there are none, the per-entity
            ' feature check below is skipped entirely.
            Dim Drs() As Feature_Entity_DefaultRow = filter.Feature.Select(filter.Feature.FeatureValueColumn.Caption & "<>''")

            If Drs.Length > 0 Then
                ' Walks backward so that deleting the current row doesn't shift the indexes of the
                ' rows still to be visited.
                For Index As Integer = DT.Rows.Count - 1 To 0 Step -1
                    Dim DRW_Entity As EntityRow = DT.Rows(Index)
                    ' Loads one feature table per remaining entity, all on the same connection.
                    Dim DT_Feature_Entity As Feature_Entity_DefaultDataTable = Feature.GetList(DRW_Entity.Id, CommandConnection)

                    For Each DRW_F As Feature_Entity_DefaultRow In filter.Feature.Rows
                        ' Attributes of IdType 5 match as a substring using the DataTable '*'
                        ' wildcard. Other types need the exact value, and an empty value adds
                        ' no condition.
                        If DRW_F.IdType = 5 AndAlso DRW_F.FeatureValue <> String.Empty Then
                            Condition = DT_Feature_Entity.FeatureValueColumn.Caption & " Like '*" & SqlText(DRW_F.FeatureValue) & "*'"
                        ElseIf DRW_F.FeatureValue <> String.Empty Then
                            Condition = DT_Feature_Entity.FeatureValueColumn.Caption & "='" & SqlText(DRW_F.FeatureValue) & "'"
                        Else
                            Condition = String.Empty
                        End If

                        If Condition <> String.Empty Then
                            ' Drs is reused here. An entity is kept only if it has a row for this
                            ' feature that meets the condition. Every non-empty filter feature
                            ' must match, and the first miss deletes the entity and stops checking
                            ' its other features.
                            Drs = DT_Feature_Entity.Select(DT_Feature_Entity.IdFeatureColumn.Caption & "=" & DRW_F.IdFeature & " AND " & Condition)
                            If Drs.Length = 0 Then
                                DRW_Entity.Delete()
                                Exit For
                            End If
                        End If
                    Next
                Next

                ' AcceptChanges removes the rows marked as deleted, so the returned table holds
                ' only the entities that matched.
                DT.AcceptChanges()

            End If

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

        Return DT

    End Function

    ''' <summary>
    ''' Condition is appended as is after SELECT * FROM the table, so it must begin with WHERE or be
    ''' empty. An empty Condition returns every row, trashed ones included.
    ''' </summary>
    Public Function GetList(ByVal Condition As String, Optional ByVal CommandConnection As CommandConnection = Nothing) As EntityDataTable
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanRead)

        Dim LocalConnection As Boolean = False
        Dim DT As EntityDataTable

        Try
            Dim SQL As String

            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If

            Dim DT_ = New EntityDataTable
            SQL = "SELECT * FROM " & DT_.TableName

            SQL &= " " & Condition
            DT = cmdSelect(DT_, SQL, CommandConnection)

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

        Return DT

    End Function

    ''' <summary>
    ''' Returns a table rather than a row. It has no rows when the Id is absent, and callers that
    ''' index Rows(0) rely on a match.
    ''' </summary>
    Public Function GetSingle(ByVal Id As Long, Optional ByVal CommandConnection As CommandConnection = Nothing) As EntityDataTable
        Common.HavePermission(Setting.Common.EntityName, Security.Common.PermitionType.CanRead)

        Dim LocalConnection As Boolean = False
        Dim DT As EntityDataTable

        Try
            Dim SQL As String
            If IsNothing(CommandConnection) Then
                LocalConnection = True
                CommandConnection = New DataPLAN_SDK.Rules.DataAccess.CommandConnection(Setting.Archive.StringConnection)
            End If

            Dim DT_ = New EntityDataTable
            SQL = " WHERE " & DT_.IdColumn.Caption & " = " & Id
            DT = GetList(SQL, CommandConnection)

            If LocalConnection = True Then _
                CommandConnection.Transaction.Commit()

        Catch ex As Exception
            If LocalConnection = True Then _
                CommandConnection.Transaction.Rollback()
            Throw ex

        Finally
            If LocalConnection = True Then _
                CommandConnection.Connection.Close()

        End Try

        Return DT

    End Function

    ''' <summary>
    ''' DataTable.ToString gives the table name when no display expression is set, so the data
    ''' source is named People_ followed by the table name. The preview is then opened under the
    ''' given MDI parent form.
    ''' </summary>
    Friend Sub Print(ByVal DT As EntityDataTable, ByVal MdiParent As System.Windows.Forms.Form)
        Dim oReportDataSourceObject As New xPlanToolkit.Windows.Forms.Report.DataSourceObject
        oReportDataSourceObject.Name = "People_" & DT.ToString
        oReportDataSourceObject.Value = DT

        Dim DSO As New List(Of xPlanToolkit.Windows.Forms.Report.DataSourceObject)
        DSO.Add(oReportDataSourceObject)
        DataPLAN_SDK.Rules.Report.Preview(Setting.Common.EntityNameParent, Setting.Common.EntityName, "rptEntity.rdlc", DSO, Setting.Common.EntityDescription, MdiParent)
    End Sub

End Module
