' Stand-in for the host's data layer: named connections, data tables and SQL commands, handed to SQLite
' (Debian's Mono.Data.Sqlite). A Jet connection string's "Data Source" path holds an SQLite file.
Imports System.Data
Imports Mono.Data.Sqlite

Namespace Foxtable

    Partial Public Class ConnectionCollection
        Private ReadOnly _map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function Contains(name As String) As Boolean
            Return _map.ContainsKey(name)
        End Function

        Public Function TryConnect(connectionString As String, ByRef errorText As String) As Boolean
            Try
                Using cn = OpenFile(DataSourceOf(connectionString), False)
                    Using cmd As New SqliteCommand("SELECT count(*) FROM sqlite_master", cn)
                        cmd.ExecuteScalar()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                errorText = ex.Message
                Return False
            End Try
        End Function

        Public Sub Add(name As String, connectionString As String)
            _map(name) = DataSourceOf(connectionString)
        End Sub

        Public Sub Delete(name As String)
            _map.Remove(name)
        End Sub

        ''' <summary>The file of a named connection; "" is the project's own data.</summary>
        Friend Function FileOf(name As String) As String
            If String.IsNullOrEmpty(name) Then Return Host.ProjectDataFile
            If Not _map.ContainsKey(name) Then Throw New InvalidOperationException("没有名为[" & name & "]的数据源")
            Return _map(name)
        End Function

        Friend Function Open(name As String) As SqliteConnection
            Return OpenFile(FileOf(name), True)
        End Function

        Friend Shared Function DataSourceOf(connectionString As String) As String
            For Each part In connectionString.Split(";"c)
                Dim kv = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then Return kv(1).Trim()
            Next
            Throw New ArgumentException("连接字符串中没有 Data Source")
        End Function

        Friend Shared Function OpenFile(path As String, create As Boolean) As SqliteConnection
            If Not create AndAlso Not System.IO.File.Exists(path) Then Throw New System.IO.FileNotFoundException("找不到数据库文件", path)
            Dim cn As New SqliteConnection("Data Source=" & path)
            cn.Open()
            Return cn
        End Function
    End Class

    ''' <summary>An SQL command on a named connection; {表名} is replaced by the quoted table name.</summary>
    Partial Public Class SQLCommand
        Public Property ConnectionName As String = ""
        Public Property CommandText As String = ""

        Friend Shared Function Substitute(sql As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(sql, "\{([^}]+)\}", "[$1]")
        End Function

        Private Function Command(cn As SqliteConnection) As SqliteCommand
            Return New SqliteCommand(Substitute(CommandText), cn)
        End Function

        Public Function ExecuteReader() As DataTable
            Try
                Using cn = Host.Connections.Open(ConnectionName), cmd = Command(cn), da As New SqliteDataAdapter(cmd)
                    Dim t As New System.Data.DataTable("Result")
                    da.Fill(t)
                    Return New DataTable(t)
                End Using
            Catch ex As SqliteException
                Return Nothing
            End Try
        End Function

        Public Function ExecuteScalar() As Object
            Using cn = Host.Connections.Open(ConnectionName), cmd = Command(cn)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cn = Host.Connections.Open(ConnectionName), cmd = Command(cn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Enum DataRowState
        Detached = 1
        Unchanged = 2
        Added = 4
        Deleted = 8
        Modified = 16
    End Enum

    ''' <summary>The data tables that are loaded, and those the project defines but has not loaded yet.</summary>
    Partial Public Class DataTableCollection
        Implements IEnumerable(Of DataTable)
        Private ReadOnly _loaded As New List(Of DataTable)

        Default Public ReadOnly Property Item(name As String) As DataTable
            Get
                Dim t = _loaded.Find(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then Throw New ArgumentException("没有名为[" & name & "]的表")
                Return t
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return _loaded.Exists(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Loads a table of the project definition that was not loaded at start-up.</summary>
        Public Sub Load(name As String)
            If Contains(name) Then Return
            Dim def = Host.Project.TableDef(name)
            Dim t As New DataTable(name, def.Connection)
            t.Load()
            Add(t)
        End Sub

        Public Sub Unload(names As String)
            For Each n In names.Split("|"c)
                Dim t = _loaded.Find(Function(x) x.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
                If t IsNot Nothing Then
                    _loaded.Remove(t)
                    Host.Tables.Remove(t)
                End If
            Next
        End Sub

        Friend Sub Add(t As DataTable)
            _loaded.Add(t)
            Host.Tables.Add(New Table(t.Name, t))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataTable) Implements IEnumerable(Of DataTable).GetEnumerator
            Return _loaded.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class DataTable
        Public ReadOnly Property Name As String
        Public Property ConnectionName As String
        Public Property LoadFilter As String = ""
        Public ReadOnly Property Base As System.Data.DataTable
        Private ReadOnly _rows As New Dictionary(Of System.Data.DataRow, DataRow)
        Private ReadOnly _styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)
        Friend Loading As Boolean

        ''' <summary>A table of a connection; its rows come with Load.</summary>
        Sub New(name As String, connectionName As String)
            Me.Name = name
            Me.ConnectionName = connectionName
            Base = New System.Data.DataTable(name)
            AddHandler Base.ColumnChanging, AddressOf OnColumnChanging
        End Sub

        ''' <summary>A table made in memory (query results, built data sources).</summary>
        Sub New(base As System.Data.DataTable)
            Name = base.TableName
            ConnectionName = Nothing
            Me.Base = base
            AddHandler base.ColumnChanging, AddressOf OnColumnChanging
        End Sub

        Private Sub OnColumnChanging(sender As Object, e As DataColumnChangeEventArgs)
            If Not Loading Then Host.RaiseTableEvent(Name, "DataColChanging", New DataColEventArgs(Me, Wrap(e.Row), e.Column.ColumnName))
        End Sub

        Friend Function Wrap(r As System.Data.DataRow) As DataRow
            If r Is Nothing Then Return Nothing
            Dim w As DataRow = Nothing
            If Not _rows.TryGetValue(r, w) Then
                w = New DataRow(Me, r)
                _rows(r) = w
            End If
            Return w
        End Function

        Private Function Quoted() As String
            Return "[" & If(SourceName, Name) & "]"
        End Function

        Public Sub Load()
            Load(True)
        End Sub

        Public Sub Load(reload As Boolean)
            If ConnectionName Is Nothing Then Return
            Dim sql = "SELECT * FROM " & Quoted()
            If Not String.IsNullOrEmpty(LoadFilter) Then sql &= " WHERE " & LoadFilter
            sql &= " ORDER BY [_SortKey], [_Identify]"
            Loading = True
            Try
                Using cn = Host.Connections.Open(ConnectionName), cmd As New SqliteCommand(sql, cn), da As New SqliteDataAdapter(cmd)
                    Base.Clear()
                    _rows.Clear()
                    If Base.Columns.Count = 0 Then
                        da.FillSchema(Base, SchemaType.Source)
                        For Each c As DataColumn In Base.Columns
                            c.ReadOnly = False
                            c.AllowDBNull = True
                            c.MaxLength = -1
                        Next
                        If Base.Columns.Contains("_Identify") Then
                            With Base.Columns("_Identify")
                                .AutoIncrement = True
                                .AutoIncrementSeed = -1
                                .AutoIncrementStep = -1
                            End With
                        End If
                        Base.PrimaryKey = New DataColumn() {}
                    End If
                    da.Fill(Base)
                End Using
            Finally
                Loading = False
            End Try
        End Sub

        Public Sub Save()
            If ConnectionName Is Nothing Then Base.AcceptChanges() : Return
            Dim changes = Base.GetChanges()
            If changes Is Nothing Then Return
            Using cn = Host.Connections.Open(ConnectionName), tr = cn.BeginTransaction()
                For Each r As System.Data.DataRow In Base.Rows.Cast(Of System.Data.DataRow).ToList()
                    WriteRow(cn, r)
                Next
                tr.Commit()
            End Using
            Loading = True
            Base.AcceptChanges()
            Loading = False
        End Sub

        ''' <summary>Writes one row now (DataRow.Save).</summary>
        Friend Sub SaveRow(r As System.Data.DataRow)
            If ConnectionName Is Nothing Then r.AcceptChanges() : Return
            Using cn = Host.Connections.Open(ConnectionName)
                WriteRow(cn, r)
            End Using
            Loading = True
            r.AcceptChanges()
            Loading = False
        End Sub

        ''' <summary>Writes a row's pending change (delete, insert or update) to the data source.</summary>
        Private Sub WriteRow(cn As SqliteConnection, r As System.Data.DataRow)
            Select Case r.RowState
                Case System.Data.DataRowState.Deleted
                    Exec(cn, "DELETE FROM " & Quoted() & " WHERE [_Identify] = @id", "@id", r("_Identify", DataRowVersion.Original))
                Case System.Data.DataRowState.Added
                    Insert(cn, r)
                Case System.Data.DataRowState.Modified
                    Update(cn, r)
            End Select
        End Sub

        Private Function DataColumns() As List(Of DataColumn)
            Return Base.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName <> "_Identify").ToList()
        End Function

        Private Sub Insert(cn As SqliteConnection, r As System.Data.DataRow)
            Dim cols = DataColumns()
            Using cmd As New SqliteCommand("INSERT INTO " & Quoted() & " (" & String.Join(",", cols.Select(Function(c) "[" & c.ColumnName & "]")) &
                                           ") VALUES (" & String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")", cn)
                For i = 0 To cols.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, r(cols(i)))
                Next
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT last_insert_rowid()"
                Dim id = CLng(cmd.ExecuteScalar())
                Loading = True
                If Base.Columns.Contains("_Identify") Then r("_Identify") = id
                If Base.Columns.Contains("_SortKey") AndAlso r.IsNull("_SortKey") Then
                    r("_SortKey") = id
                    Exec(cn, "UPDATE " & Quoted() & " SET [_SortKey] = @id WHERE [_Identify] = @id", "@id", id)
                End If
                Loading = False
            End Using
        End Sub

        Private Sub Update(cn As SqliteConnection, r As System.Data.DataRow)
            Dim cols = DataColumns()
            Using cmd As New SqliteCommand("UPDATE " & Quoted() & " SET " & String.Join(",", cols.Select(Function(c, i) "[" & c.ColumnName & "] = @p" & i)) &
                                           " WHERE [_Identify] = @id", cn)
                For i = 0 To cols.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, r(cols(i)))
                Next
                cmd.Parameters.AddWithValue("@id", r("_Identify"))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function Exec(cn As SqliteConnection, sql As String, ParamArray args() As Object) As Integer
            Using cmd As New SqliteCommand(sql, cn)
                For i = 0 To args.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function Where(filter As String) As String
            Return If(String.IsNullOrEmpty(filter), "", " WHERE " & filter)
        End Function

        Public Sub RejectChanges()
            Loading = True
            Base.RejectChanges()
            Loading = False
        End Sub

        Public ReadOnly Property HasChanges As Boolean
            Get
                Return Base.GetChanges() IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property DataRows As DataRows
            Get
                Return New DataRows(Me)
            End Get
        End Property

        Public ReadOnly Property DataCols As DataCols
            Get
                Return New DataCols(Me)
            End Get
        End Property

        Public ReadOnly Property SysStyles(name As String) As CellStyle
            Get
                If Not _styles.ContainsKey(name) Then _styles(name) = New CellStyle()
                Return _styles(name)
            End Get
        End Property

        Public Function Find(filter As String) As DataRow
            Return Find(filter, "", 0)
        End Function

        Public Function Find(filter As String, sort As String, index As Integer) As DataRow
            Dim found = Base.Select(filter, sort)
            Return If(index < found.Length, Wrap(found(index)), Nothing)
        End Function

        Public Function [Select](filter As String) As List(Of DataRow)
            Return Base.Select(filter).Select(Function(r) Wrap(r)).ToList()
        End Function

        Public Function Compute(expression As String) As Object
            Return Base.Compute(expression, "")
        End Function

        Public Function GetComboListString(col As String, filter As String) As String
            Return GetComboListString(col, filter, "")
        End Function

        Public Function GetComboListString(col As String, filter As String, sort As String) As String
            Dim values As New List(Of String)
            For Each r In Base.Select(filter, sort)
                If r.IsNull(col) Then Continue For
                Dim s = CStr(r(col))
                If Not values.Contains(s) Then values.Add(s)
            Next
            Return String.Join("|", values)
        End Function

        Public Function SQLGetValues(col As String, filter As String, sort As String) As List(Of String)
            Dim order = If(String.IsNullOrEmpty(sort), "", " ORDER BY MIN([" & sort & "])")
            Dim values As New List(Of String)
            Using cn = Host.Connections.Open(ConnectionName),
                  cmd As New SqliteCommand("SELECT [" & col & "] FROM " & Quoted() & Where(filter) & " GROUP BY [" & col & "]" & order, cn),
                  rd = cmd.ExecuteReader()
                While rd.Read()
                    If Not rd.IsDBNull(0) Then values.Add(CStr(rd(0)))
                End While
            End Using
            Return values
        End Function

        Public Function SQLGetComboListString(col As String, filter As String, sort As String) As String
            Return String.Join("|", SQLGetValues(col, filter, sort))
        End Function

        Public Sub SQLReplaceFor(col As String, value As Object, filter As String)
            Using cn = Host.Connections.Open(ConnectionName)
                Exec(cn, "UPDATE " & Quoted() & " SET [" & col & "] = @v" & Where(filter), "@v", value)
            End Using
        End Sub

        Public Sub SQLDeleteFor(filter As String)
            Using cn = Host.Connections.Open(ConnectionName)
                Exec(cn, "DELETE FROM " & Quoted() & Where(filter))
            End Using
        End Sub

        Public Sub DeleteFor(filter As String)
            For Each r In Base.Select(filter)
                r.Delete()
            Next
        End Sub

        Public Sub ChangeConnection(connectionName As String)
            Me.ConnectionName = connectionName
            Load()
        End Sub

        Public Sub BuildHeader()
            For Each t In Host.Tables.All.Where(Function(x) x.DataTable Is Me)
                t.RefreshHeader()
            Next
        End Sub
    End Class

    Partial Public Class DataRows
        Implements IEnumerable(Of DataRow)
        Private ReadOnly _table As DataTable
        Sub New(table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Live().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DataRow
            Get
                Return Live()(index)
            End Get
        End Property

        Private Function Live() As List(Of DataRow)
            Return _table.Base.Rows.Cast(Of System.Data.DataRow).Where(Function(r) r.RowState <> System.Data.DataRowState.Deleted).Select(Function(r) _table.Wrap(r)).ToList()
        End Function

        ''' <summary>Removes the loaded rows; with True they are deleted from the data source too at the next Save.</summary>
        Public Sub Clear()
            _table.Loading = True
            _table.Base.Clear()
            _table.Loading = False
        End Sub

        Public Sub Clear(deleteStored As Boolean)
            If deleteStored Then
                For Each r In Live()
                    r.Delete()
                Next
            Else
                Clear()
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataRow) Implements IEnumerable(Of DataRow).GetEnumerator
            Return Live().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class DataRow
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property Base As System.Data.DataRow

        Sub New(table As DataTable, row As System.Data.DataRow)
            DataTable = table
            Base = row
        End Sub

        ''' <summary>A column's value; Nothing where the cell is empty.</summary>
        Default Public Property Item(col As String) As Object
            Get
                Dim v = Base(col)
                Return If(TypeOf v Is DBNull, Nothing, v)
            End Get
            Set(value As Object)
                Dim c = Base.Table.Columns(col)
                If value Is Nothing OrElse (TypeOf value Is String AndAlso value = "" AndAlso c.DataType IsNot GetType(String)) Then
                    Base(col) = DBNull.Value
                Else
                    Base(col) = value
                End If
            End Set
        End Property

        Public Function IsNull(col As String) As Boolean
            Return Base.IsNull(col)
        End Function

        Public ReadOnly Property RowState As DataRowState
            Get
                Return CType(Base.RowState, DataRowState)
            End Get
        End Property

        Public Sub Delete()
            Base.Delete()
        End Sub

        Public Sub Save()
            DataTable.SaveRow(Base)
        End Sub

        ''' <summary>Copies a binary column of this row, as stored, into a file; True when it held content.</summary>
        Public Function SQLLoadFile(col As String, file As String) As Boolean
            Using cn = Host.Connections.Open(DataTable.ConnectionName),
                  cmd As New SqliteCommand("SELECT [" & col & "] FROM [" & DataTable.Name & "] WHERE [_Identify] = @id", cn)
                cmd.Parameters.AddWithValue("@id", Base("_Identify"))
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
                Dim bytes = If(TypeOf v Is Byte(), DirectCast(v, Byte()), System.Text.Encoding.UTF8.GetBytes(CStr(v)))
                If bytes.Length = 0 Then Return False
                System.IO.File.WriteAllBytes(file, bytes)
                Return True
            End Using
        End Function

        ''' <summary>Stores a file's bytes into a binary column of this row in the data source (and in the loaded row,
        ''' so a later Save writes them back unchanged).</summary>
        Public Sub SQLInsertFile(col As String, file As String)
            Dim bytes = System.IO.File.ReadAllBytes(file)
            Using cn = Host.Connections.Open(DataTable.ConnectionName),
                  cmd As New SqliteCommand("UPDATE [" & DataTable.Name & "] SET [" & col & "] = @v WHERE [_Identify] = @id", cn)
                cmd.Parameters.AddWithValue("@v", bytes)
                cmd.Parameters.AddWithValue("@id", Base("_Identify"))
                cmd.ExecuteNonQuery()
            End Using
            Dim unchanged = Base.RowState = System.Data.DataRowState.Unchanged
            DataTable.Loading = True
            Base(col) = bytes
            If unchanged Then Base.AcceptChanges()
            DataTable.Loading = False
        End Sub
    End Class

    Partial Public Class DataCols
        Implements IEnumerable(Of DataCol)
        Private ReadOnly _table As DataTable
        Sub New(table As DataTable)
            _table = table
        End Sub

        Default Public ReadOnly Property Item(name As String) As DataCol
            Get
                Return New DataCol(_table.Base.Columns(name))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _table.Base.Columns.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DataCol) Implements IEnumerable(Of DataCol).GetEnumerator
            Return _table.Base.Columns.Cast(Of DataColumn).Where(Function(c) Not c.ColumnName.StartsWith("_")).Select(Function(c) New DataCol(c)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class DataCol
        Public ReadOnly Property Base As DataColumn
        Sub New(c As DataColumn)
            Base = c
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Base.ColumnName
            End Get
        End Property
        Public Property Caption As String
            Get
                Return Base.Caption
            End Get
            Set(value As String)
                Base.Caption = value
            End Set
        End Property
        ''' <summary>The display format of the column (a .NET format string), used by grids and bound inputs.</summary>
        Public Sub SetFormat(format As String)
            Base.ExtendedProperties("Format") = format
            WinForm.Control.RefreshBound(Base)
            For Each t In Host.Tables.All.Where(Function(x) x.DataTable.Base Is Base.Table)
                t.RefreshHeader()
            Next
        End Sub
        Public ReadOnly Property Format As String
            Get
                Return CStr(Base.ExtendedProperties("Format"))
            End Get
        End Property
    End Class

    ''' <summary>Builds an in-memory table to be shown through Table.DataSource.</summary>
    Partial Public Class DataTableBuilder
        Private ReadOnly _t As System.Data.DataTable
        Sub New(tableName As String)
            _t = New System.Data.DataTable(tableName)
        End Sub
        Public Sub AddDef(colName As String, type As System.Type, length As Integer)
            Dim c = _t.Columns.Add(colName, type)
            If type Is GetType(String) Then c.MaxLength = length
        End Sub
        Public Sub AddDef(colName As String, type As System.Type)
            _t.Columns.Add(colName, type)
        End Sub
        Public Function BuildDataSource() As DataTable
            Return New DataTable(_t)
        End Function
    End Class

    Partial Public Class CellStyle
        Public Property BackColor As System.Drawing.Color
        Public Property ForeColor As System.Drawing.Color
        Public Property BorderColor As System.Drawing.Color
    End Class
End Namespace
