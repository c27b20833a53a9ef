''' <summary>
''' Values of one record's attributes, in the Entity_Feature table of the library's archive.
''' </summary>
Public Module Feature

    ''' <summary>
    ''' Builds a command on the caller's connection and transaction, so these attribute writes
    ''' commit or roll back together with the caller's other writes. Each value becomes a positional
    ''' parameter that fills the next "?" in the SQL, in the order given.
    ''' </summary>
    Private Function NewCommand(ByVal SQL As String, ByVal CommandConnection As CommandConnection, ByVal ParamArray Values() As Object) As DbCommand
        Dim Command = CommandConnection.Connection.CreateCommand()
        Command.Transaction = CommandConnection.Transaction
        Command.CommandText = SQL
        For Each Value In Values
            Dim Parameter = Command.CreateParameter()
            Parameter.Value = Value
            Command.Parameters.Add(Parameter)
        Next
        Return Command
    End Function

    ''' <summary>
    ''' Stores one attribute value of one record. The caller commits or rolls back through the
    ''' CommandConnection.
    ''' </summary>
    Public Sub AddNew(ByVal IdEntity As Long, ByVal IdFeature As Long, ByVal FeatureValue As String, ByVal CommandConnection As CommandConnection)
        NewCommand("INSERT INTO Entity_Feature (IdEntity, IdFeature, FeatureValue) VALUES (?, ?, ?)", CommandConnection, IdEntity, IdFeature, FeatureValue).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Removes every stored attribute value of the record at once, whatever its IdFeature.
    ''' </summary>
    Public Sub Delete(ByVal IdEntity As Long, ByVal CommandConnection As CommandConnection)
        NewCommand("DELETE FROM Entity_Feature WHERE IdEntity = ?", CommandConnection, IdEntity).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Only IdFeature and FeatureValue are selected, so IdType stays DBNull in the returned rows. A
    ''' record with no attributes gives an empty table.
    ''' </summary>
    Public Function GetList(ByVal IdEntity As Long, ByVal CommandConnection As CommandConnection) As Feature_Entity_DefaultDataTable
        Dim DT As New Feature_Entity_DefaultDataTable
        Using Reader = NewCommand("SELECT IdFeature, FeatureValue FROM Entity_Feature WHERE IdEntity = ?", CommandConnection, IdEntity).ExecuteReader()
            DT.Load(Reader)
        End Using
        Return DT
    End Function

End Module
