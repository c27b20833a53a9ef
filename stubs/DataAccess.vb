' Stand-in for the SDK's data access layer (DataPLAN_SDK.Rules.DataAccess). The original
' works on an Access (Jet) archive; this one works on a SQLite file through Mono.Data.Sqlite
' and turns the Jet forms of the given SQL (& concatenation, #...# dates) into SQLite's.

Namespace Global.DataPLAN_SDK.Rules.DataAccess

    Public Class CommandConnection
        Public ReadOnly Property Connection As DbConnection
        Public ReadOnly Property Transaction As DbTransaction

        Public Sub New(ByVal StringConnection As String)
            Connection = New SqliteConnection(StringConnection)
            Connection.Open()
            ' ReadCommitted begins a deferred transaction, so a second connection may still read.
            Transaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
        End Sub
    End Class

    Public Module DataAccess
        ''' <summary>Connection string of the SDK's own archive, set by the host.</summary>
        Public SdkStringConnection As String

        Friend Function NewCommand(ByVal SQL As String, ByVal CC As CommandConnection, ByVal ParamArray Values() As Object) As DbCommand
            Dim Cmd = CC.Connection.CreateCommand()
            Cmd.Transaction = CC.Transaction
            Cmd.CommandText = SQL
            For Each Value In Values
                Dim P = Cmd.CreateParameter()
                P.Value = If(Value, DBNull.Value)
                Cmd.Parameters.Add(P)
            Next
            Return Cmd
        End Function

        ''' <summary>Turns Jet's &amp; into || and #date# into a quoted date, outside quoted text.</summary>
        Friend Function ToSqlite(ByVal SQL As String) As String
            Dim Result As New System.Text.StringBuilder
            Dim Quoted As Boolean = False
            Dim I As Integer = 0
            While I < SQL.Length
                Dim C As Char = SQL(I)
                If C = "'"c Then Quoted = Not Quoted
                If Quoted OrElse (C <> "&"c AndAlso C <> "#"c) Then
                    Result.Append(C)
                ElseIf C = "&"c Then
                    Result.Append("||")
                Else
                    Dim EndAt As Integer = SQL.IndexOf("#"c, I + 1)
                    Dim Value As Date = Date.Parse(SQL.Substring(I + 1, EndAt - I - 1), Globalization.CultureInfo.InvariantCulture)
                    Result.Append("'" & Value.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                    I = EndAt
                End If
                I += 1
            End While
            Return Result.ToString
        End Function

        Public Function cmdSelect(ByVal DT As DataTable, ByVal SQL As String, ByVal CC As CommandConnection, ByVal ParamArray Values() As Object) As DataTable
            Call New SqliteDataAdapter(NewCommand(ToSqlite(SQL), CC, Values)).Fill(DT)
            Return DT
        End Function

        ''' <summary>Inserts every row of DT into its table, leaving out the AutoIncrement
        ''' columns, and returns the Id of the last row when ReturnId is set.</summary>
        Public Function cmdInsert(ByVal DT As DataTable, ByVal CC As CommandConnection, Optional ByVal ReturnId As Boolean = False) As Long
            Dim Columns = DT.Columns.Cast(Of DataColumn).Where(Function(C) Not C.AutoIncrement).ToList
            Dim SQL = "INSERT INTO " & DT.TableName & " (" & String.Join(",", Columns.Select(Function(C) C.ColumnName)) &
                ") VALUES (" & String.Join(",", Columns.Select(Function(C) "?")) & ")"
            For Each Row As DataRow In DT.Rows
                NewCommand(SQL, CC, Columns.Select(Function(C) Row(C)).ToArray).ExecuteNonQuery()
            Next
            If ReturnId Then Return NewCommand("SELECT last_insert_rowid()", CC).ExecuteScalar()
            Return 0
        End Function

        ''' <summary>Writes every row of DT over the stored row of the same primary key.</summary>
        Public Sub cmdModify(ByVal DT As DataTable, ByVal CC As CommandConnection)
            Dim Key = DT.PrimaryKey(0)
            Dim Columns = DT.Columns.Cast(Of DataColumn).Where(Function(C) C IsNot Key).ToList
            Dim SQL = "UPDATE " & DT.TableName & " SET " & String.Join(",", Columns.Select(Function(C) C.ColumnName & "=?")) &
                " WHERE " & Key.ColumnName & "=?"
            For Each Row As DataRow In DT.Rows
                NewCommand(SQL, CC, Columns.Select(Function(C) Row(C)).Concat({Row(Key)}).ToArray).ExecuteNonQuery()
            Next
        End Sub

        Public Sub cmdDelete(ByVal TableName As String, ByVal Condition As String, ByVal CC As CommandConnection)
            NewCommand("DELETE FROM " & TableName & Condition, CC).ExecuteNonQuery()
        End Sub
    End Module

End Namespace
