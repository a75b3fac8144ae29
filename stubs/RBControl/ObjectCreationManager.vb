' Stand-in for the RBControl framework's object store: one instance per row, on a SQLite file
' instead of the framework's SQL Server. A class is the table of its name, a read/write property
' a column; a property holding another data object is the column <name>ID.
Imports System.Data
Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Data.Sqlite

Public Class ObjectCreationManager
    Public Enum LoadSource
        [Default]
        Database
    End Enum

    ''' <summary>The setting that points the store at its SQLite file.</summary>
    Public Shared Property connectionString As String

    Private Shared ReadOnly instances As New Dictionary(Of String, BaseClassData)

    ''' <summary>Points the store at dataFile; a new file is made from the SQL script.</summary>
    Public Shared Sub openDataFile(dataFile As String, scriptFile As String)
        Dim isNew = Not IO.File.Exists(dataFile)
        connectionString = New SqliteConnectionStringBuilder With {.DataSource = dataFile}.ToString()
        instances.Clear()
        If isNew Then inTransaction(Sub(con) command(con, IO.File.ReadAllText(scriptFile)).ExecuteNonQuery())
    End Sub

    Friend Shared Sub inTransaction(work As Action(Of SqliteConnection))
        Using con As New SqliteConnection(connectionString)
            con.Open()
            Using transaction = con.BeginTransaction()
                work(con)
                transaction.Commit()
            End Using
        End Using
    End Sub

    Private Shared Function command(con As SqliteConnection, sql As String, ParamArray values() As Object) As SqliteCommand
        Dim cmd = con.CreateCommand()
        cmd.CommandText = sql
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>The stored properties: read/write ones, not the base's own bookkeeping.</summary>
    Friend Shared Function storedProperties(type As Type) As List(Of PropertyInfo)
        Return type.GetProperties().Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.DeclaringType IsNot GetType(BaseClassData)).ToList()
    End Function

    Private Shared Function isReference(p As PropertyInfo) As Boolean
        Return GetType(BaseClassData).IsAssignableFrom(p.PropertyType)
    End Function

    Private Shared Function columnName(p As PropertyInfo) As String
        Return If(isReference(p), p.Name & "ID", p.Name)
    End Function

    Private Shared Function key(type As Type, id As Integer?) As String
        Return type.Name & "#" & id
    End Function

    Friend Shared Sub remember(obj As BaseClassData)
        instances(key(obj.GetType(), obj.ID)) = obj
    End Sub

    ''' <summary>Inserts a new object, giving it its ID, or updates a saved one.</summary>
    Friend Shared Sub writeRow(obj As BaseClassData, con As SqliteConnection)
        Dim props = storedProperties(obj.GetType())
        Dim columns = props.Select(AddressOf columnName).ToList()
        Dim values = props.Select(Function(p) If(isReference(p), DirectCast(p.GetValue(obj), BaseClassData)?.ID, p.GetValue(obj))).ToList()
        Dim table = obj.GetType().Name
        If obj.ID.HasValue Then
            values.Add(obj.ID)
            command(con, "UPDATE " & table & " SET " & String.Join(", ", columns.Select(Function(c, i) c & " = @p" & i)) & " WHERE ID = @p" & columns.Count, values.ToArray()).ExecuteNonQuery()
        Else
            obj.ID = CInt(command(con, "INSERT INTO " & table & " (" & String.Join(", ", columns) & ") VALUES (" & String.Join(", ", columns.Select(Function(c, i) "@p" & i)) & "); SELECT last_insert_rowid()", values.ToArray()).ExecuteScalar())
        End If
    End Sub

    ''' <summary>The instances of the rows that match the filter. An object in edit mode is left as it is.</summary>
    Private Shared Function load(type As Type, filter As String, values() As Object) As List(Of BaseClassData)
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using con As New SqliteConnection(connectionString)
            con.Open()
            Using reader = command(con, "SELECT * FROM " & type.Name & " WHERE " & filter, values).ExecuteReader()
                While reader.Read()
                    rows.Add(Enumerable.Range(0, reader.FieldCount).ToDictionary(Function(i) reader.GetName(i), Function(i) reader.GetValue(i), StringComparer.OrdinalIgnoreCase))
                End While
            End Using
        End Using
        Return rows.Select(Function(row) fill(type, row)).ToList()
    End Function

    Private Shared Function fill(type As Type, row As Dictionary(Of String, Object)) As BaseClassData
        Dim obj As BaseClassData = Nothing
        If Not instances.TryGetValue(key(type, CInt(row("ID"))), obj) Then
            obj = Activator.CreateInstance(type)
            obj.ID = CInt(row("ID"))
            remember(obj)
        ElseIf obj.editMode Then
            Return obj
        End If
        For Each p In storedProperties(type)
            Dim value = row(columnName(p))
            If value Is DBNull.Value Then
                p.SetValue(obj, Nothing)
            ElseIf isReference(p) Then
                p.SetValue(obj, getObjectByID(CInt(value), p.PropertyType, "", LoadSource.Default, IsolationLevel.ReadCommitted))
            Else
                p.SetValue(obj, Convert.ChangeType(value, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType), CultureInfo.InvariantCulture))
            End If
        Next
        Return obj
    End Function

    ''' <summary>The row's instance, or Nothing. Default loads it once, Database reads the row again.</summary>
    Public Shared Function getObjectByID(id As Integer?, type As Type, rootNameSpace As String, source As LoadSource, isolation As IsolationLevel) As BaseClassData
        Dim obj As BaseClassData = Nothing
        If Not id.HasValue Then Return Nothing
        If source = LoadSource.Default AndAlso instances.TryGetValue(key(type, id), obj) Then Return obj
        Return load(type, "ID = @p0", {id}).FirstOrDefault()
    End Function

    Public Shared Function getObjectList(type As Type, rootNameSpace As String, withInactive As Boolean, withDeleted As Boolean, fromCache As Boolean) As List(Of BaseClassData)
        Return load(type, "1 = 1", {})
    End Function

    ''' <summary>The rows matching the SQL condition, used as it is; values go in as @p0, @p1, ...</summary>
    Public Shared Function getListByFilter(filter As String, type As Type, rootNameSpace As String, ParamArray values() As Object) As List(Of BaseClassData)
        Return load(type, filter, values)
    End Function
End Class
