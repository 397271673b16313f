' Stand-in for DAO (Data Access Objects, the COM library of the Jet engine), which cannot run here. An .mdb
' is a SQLite file (the same one the OLE DB stand-in opens for a Jet connection); the work is handed on to
' Mono.Data.Sqlite and the Jet SQL is translated by the OLE DB stand-in's SqlDialect. Only the members the
' suite calls. A recordset reads its rows when it opens (stored order for a table); Edit/AddNew/Update/Delete
' write through at once by rowid. Errors are raised with DAO's numbers (3024 file not found, 3021 no current
' record, 3265 item not in collection, 3078 no such table, 3027 read-only, 3020 Update without Edit/AddNew).
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Dialect = System.Data.OleDb.SqlDialect

Namespace DAO

    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
        dbOpenDynaset = 2
        dbOpenSnapshot = 4
    End Enum

    Public Enum UpdateTypeEnum
        dbUpdateRegular = 1
    End Enum

    Public Enum DataTypeEnum
        dbBoolean = 1
        dbInteger = 3
        dbLong = 4
        dbCurrency = 5
        dbSingle = 6
        dbDouble = 7
        dbDate = 8
        dbText = 10
        dbMemo = 12
    End Enum

    Public Class DBEngine
        Private ReadOnly mWorkspaces As New Workspaces()

        Public ReadOnly Property Workspaces As Workspaces
            Get
                Return mWorkspaces
            End Get
        End Property
    End Class

    Public Class DBEngineClass
        Inherits DBEngine
    End Class

    Public Class Workspaces
        Private ReadOnly mDefault As New Workspace()

        Default Public ReadOnly Property Item(ByVal Index As Object) As Workspace
            Get
                ' A string name such as "#Default Workspace#" fails the CInt conversion here, and
                ' any index but 0 raises 3265, unlike DAO, which also looks up workspaces by name.
                If CInt(Index) <> 0 Then Err.Raise(3265, "DAO.Workspaces", "Item not found in this collection.")
                Return mDefault
            End Get
        End Property
    End Class

    Public Class Workspace
        ''' <summary>
        ''' Options, ReadOnly and Connect are ignored, so a database opened read-only in DAO is
        ''' still writable here, and no exclusive open or connect string takes effect.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing,
                                     Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            Dim path As String = Dialect.LocalPath(Name)
            If Name Is Nothing OrElse Not File.Exists(path) Then Err.Raise(3024, "DAO.Workspace", "Could not find file '" & Name & "'.")
            Return New Database(path)
        End Function
    End Class

    Public Class Database
        Friend Conn As SqliteConnection
        Private ReadOnly mTableDefs As TableDefs

        Friend Sub New(ByVal path As String)
            Conn = Dialect.Connect(path)
            mTableDefs = New TableDefs(Me)
        End Sub

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return mTableDefs
            End Get
        End Property

        ''' <summary>
        ''' Options and LockEdit are ignored, so dbReadOnly or dbDenyWrite has no effect here,
        ''' unlike DAO. Only Type is passed on.
        ''' </summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing,
                                      Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(Me, Name, Type, Nothing)
        End Function

        ''' <summary>Runs an action query. Jet's ALTER TABLE t ADD a ..., b ... becomes one ADD a column.</summary>
        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            Dim alter As Match = Regex.Match(Query, "^\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+(?:COLUMN\s+)?(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If alter.Success Then
                For Each col As String In SplitTop(alter.Groups(2).Value)
                    Run("ALTER TABLE " & alter.Groups(1).Value & " ADD COLUMN " & col, Nothing)
                Next
            Else
                Run(Query, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Name is ignored, so the QueryDef is never saved in the database. In DAO, a non-empty
        ''' name stores the query in the QueryDefs collection.
        ''' </summary>
        Public Function CreateQueryDef(Optional ByVal Name As String = "", Optional ByVal SQLText As String = "") As QueryDef
            Return New QueryDef(Me, SQLText)
        End Function

        Public Sub Close()
            If Conn IsNot Nothing Then Conn.Dispose()
            Conn = Nothing
        End Sub

        ''' <summary>A command for Jet SQL; named QueryDef parameters ([p] or p) become @p unless the SQL already says @p.</summary>
        Friend Function Command(ByVal sql As String, ByVal params As Dictionary(Of String, Object), Optional ByVal byName As Boolean = True) As SqliteCommand
            If params IsNot Nothing AndAlso byName Then
                For Each p As KeyValuePair(Of String, Object) In params
                    sql = Regex.Replace(sql, "\[" & Regex.Escape(p.Key) & "\]|\b" & Regex.Escape(p.Key) & "\b", "@" & p.Key, RegexOptions.IgnoreCase)
                Next
            End If
            Dim cmd As SqliteCommand = Conn.CreateCommand()
            cmd.CommandText = Dialect.Translate(sql, Dialect.Kind.Dao, Function() "?")
            If params IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In params
                    cmd.Parameters.AddWithValue("@" & p.Key, If(p.Value, DBNull.Value))
                Next
            End If
            Return cmd
        End Function

        Friend Function Run(ByVal sql As String, ByVal params As Dictionary(Of String, Object), Optional ByVal byName As Boolean = True) As Integer
            Using cmd As SqliteCommand = Command(sql, params, byName)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function SplitTop(ByVal s As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth As Integer = 0, start As Integer = 0
            For i As Integer = 0 To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = ","c AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start).Trim()) : start = i + 1
            Next
            parts.Add(s.Substring(start).Trim())
            Return parts
        End Function
    End Class

    Public Class TableDefs
        Private ReadOnly db As Database

        Friend Sub New(ByVal db As Database)
            Me.db = db
        End Sub

        Public Sub Delete(ByVal Name As String)
            Try
                db.Run("DROP TABLE [" & Name & "]", Nothing)
            Catch ex As SqliteException
                Err.Raise(3265, "DAO.TableDefs", "Item not found in this collection.")
            End Try
        End Sub
    End Class

    ''' <summary>Declared by the code only; no member is called.</summary>
    Public Class TableDef
    End Class

    Public Class QueryDef
        Private ReadOnly db As Database
        Private ReadOnly mParameters As New Parameters()
        Private ReadOnly sqlText As String

        Friend Sub New(ByVal db As Database, ByVal sql As String)
            Me.db = db
            Dim decl As Match = Regex.Match(sql, "^\s*PARAMETERS\s+(.*?);", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If decl.Success Then
                For Each p As Match In Regex.Matches(decl.Groups(1).Value, "(?:^|,)\s*\[?([A-Za-z_]\w*)\]?")
                    mParameters.Item(p.Groups(1).Value).Value = DBNull.Value
                Next
                sql = sql.Substring(decl.Length)
            End If
            sqlText = sql
        End Sub

        Public ReadOnly Property Parameters As Parameters
            Get
                Return mParameters
            End Get
        End Property

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing,
                                      Optional ByVal LockEdit As Object = Nothing) As Recordset
            Return New Recordset(db, sqlText, If(Type, RecordsetTypeEnum.dbOpenDynaset), mParameters.Values())
        End Function

        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            db.Run(sqlText, mParameters.Values())
        End Sub
    End Class

    Public Class Parameters
        Private ReadOnly items As New Dictionary(Of String, Parameter)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Name As String) As Parameter
            Get
                ' An unknown name creates a new parameter here and does not fail. DAO raises 3265
                ' for a name the query does not declare. A misspelt parameter is then bound as an
                ' extra named value and passed to the command, with no error.
                If Not items.ContainsKey(Name) Then items(Name) = New Parameter()
                Return items(Name)
            End Get
        End Property

        Friend Function Values() As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)
            For Each p As KeyValuePair(Of String, Parameter) In items
                d(p.Key) = p.Value.Value
            Next
            Return d
        End Function
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class

    Public Class Recordset
        Private ReadOnly db As Database
        Private ReadOnly table As String
        Private ReadOnly type As RecordsetTypeEnum
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly DeclaredTypes As New List(Of String)
        Private ReadOnly rows As New List(Of Object())
        Private ReadOnly rowIds As New List(Of Object)
        Private ReadOnly deleted As New List(Of Boolean)
        Private ReadOnly mFields As Fields
        Private pos As Integer
        Private editMode As Integer ' 0 none, 1 Edit, 2 AddNew
        Private buffer As Object()
        Private dirty As Boolean()
        Private mNoMatch As Boolean

        Public Property Index As String

        Friend Sub New(ByVal db As Database, ByVal source As String, ByVal type As Object, ByVal params As Dictionary(Of String, Object))
            Me.db = db
            mFields = New Fields(Me)
            Dim isTable As Boolean = Regex.IsMatch(source, "^\s*\[?[\w ]+\]?\s*$") AndAlso Not Regex.IsMatch(source, "^\s*SELECT\s", RegexOptions.IgnoreCase)
            Me.type = If(type Is Nothing, If(isTable, RecordsetTypeEnum.dbOpenTable, RecordsetTypeEnum.dbOpenDynaset), CType(CInt(type), RecordsetTypeEnum))
            If isTable Then
                table = source.Trim().Trim("["c, "]"c)
                Try
                    Load("SELECT rowid AS [__rowid], * FROM [" & table & "] ORDER BY rowid", Nothing)
                Catch ex As SqliteException
                    Err.Raise(3078, "DAO.Database", "The Microsoft Jet database engine cannot find the input table or query '" & table & "'.")
                End Try
                Return
            End If
            ' A query on one table, with no grouping or join, stays updatable: its rows carry their rowid.
            Dim one As Match = Regex.Match(source, "^\s*SELECT\s+(?!DISTINCT\b|TOP\b)([^()]+?)\s+FROM\s+(\[[^\]]+\]|[A-Za-z_]\w*)(\s+(?:AS\s+)?(?!WHERE\b|ORDER\b)([A-Za-z_]\w*))?\s*(?:(?:WHERE|ORDER)\b(?:(?!\bJOIN\b|\bGROUP\b|\bUNION\b).)*)?;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Only a plain single-table SELECT gets rowids and so can be updated. A join or a
            ' grouped query is always read-only here, while a DAO dynaset over a join can often be
            ' updated.
            If one.Success AndAlso Me.type <> RecordsetTypeEnum.dbOpenSnapshot Then
                Dim name As String = If(one.Groups(4).Success, one.Groups(4).Value, one.Groups(2).Value)
                Try
                    Load(source.Substring(0, one.Groups(1).Index) & name & ".rowid AS [__rowid], " & source.Substring(one.Groups(1).Index), params)
                    table = one.Groups(2).Value.Trim("["c, "]"c)
                    Return
                Catch ex As SqliteException
                    Names.Clear() : DeclaredTypes.Clear()
                End Try
            End If
            Load(source, params)
        End Sub

        Private Sub Load(ByVal sql As String, ByVal params As Dictionary(Of String, Object))
            Using cmd As SqliteCommand = db.Command(sql, params), r As SqliteDataReader = cmd.ExecuteReader()
                Dim idCol As Integer = -1
                For i As Integer = 0 To r.FieldCount - 1
                    If r.GetName(i) = "__rowid" Then
                        idCol = i
                    Else
                        Names.Add(r.GetName(i)) : DeclaredTypes.Add(r.GetDataTypeName(i))
                    End If
                Next
                While r.Read()
                    Dim values(Names.Count - 1) As Object
                    Dim k As Integer = 0
                    For i As Integer = 0 To r.FieldCount - 1
                        If i = idCol Then Continue For
                        Try
                            values(k) = r.GetValue(i)
                        Catch ex As FormatException
                            ' A date column holding text that Jet would have stored as a date (UPDATE ... SET
                            ' SkjemaAvsluttet='12/31/2024'): read as that date, month first as in Jet's SQL.
                            values(k) = Date.Parse(r.GetString(i), Globalization.CultureInfo.InvariantCulture)
                        End Try
                        k += 1
                    Next
                    rows.Add(values)
                    rowIds.Add(If(idCol >= 0, r.GetValue(idCol), Nothing))
                    deleted.Add(False)
                End While
            End Using
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return mFields
            End Get
        End Property

        ''' <summary>The default member: rs!Name and rs("Name") read and write the field's value.</summary>
        Default Public Property Item(ByVal Name As Object) As Object
            Get
                Return mFields(Name).Value
            End Get
            Set(ByVal value As Object)
                mFields(Name).Value = value
            End Set
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' Every row is read when the recordset opens, so the full count is known at once.
                ' A DAO dynaset or snapshot counts only the rows visited until MoveLast. Rows
                ' removed by Delete are left out of the count.
                Return deleted.FindAll(Function(d) Not d).Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                ' On an empty recordset pos stays 0, so EOF is True but BOF is False. DAO sets
                ' both BOF and EOF to True when there are no records.
                Return pos < 0
            End Get
        End Property

        Public ReadOnly Property NoMatch As Boolean
            Get
                Return mNoMatch
            End Get
        End Property

        Public Sub MoveFirst()
            Move(0)
        End Sub

        Public Sub MoveLast()
            Move(rows.Count - 1)
        End Sub

        Public Sub MoveNext()
            If pos >= rows.Count Then Err.Raise(3021, "DAO.Recordset", "No current record.")
            editMode = 0
            ' Rows removed by Delete stay in the list, so MoveNext and MovePrevious can land on
            ' them, and reading that row raises 3167. DAO skips deleted records when it moves.
            pos += 1
        End Sub

        Public Sub MovePrevious()
            If pos < 0 Then Err.Raise(3021, "DAO.Recordset", "No current record.")
            editMode = 0
            pos -= 1
        End Sub

        Private Sub Move(ByVal i As Integer)
            If rows.Count = 0 Then Err.Raise(3021, "DAO.Recordset", "No current record.")
            editMode = 0
            pos = i
        End Sub

        Private Sub CheckUpdatable()
            If table Is Nothing OrElse type = RecordsetTypeEnum.dbOpenSnapshot Then Err.Raise(3027, "DAO.Recordset", "Cannot update. Database or object is read-only.")
        End Sub

        Public Sub AddNew()
            CheckUpdatable()
            buffer = New Object(Names.Count - 1) {}
            For i As Integer = 0 To buffer.Length - 1
                buffer(i) = DBNull.Value
            Next
            dirty = New Boolean(Names.Count - 1) {}
            editMode = 2
        End Sub

        Public Sub Edit()
            CheckUpdatable()
            buffer = CType(Current().Clone(), Object())
            dirty = New Boolean(Names.Count - 1) {}
            editMode = 1
        End Sub

        Public Sub Update(Optional ByVal UpdateType As Integer = UpdateTypeEnum.dbUpdateRegular, Optional ByVal Force As Boolean = False)
            If editMode = 0 Then Err.Raise(3020, "DAO.Recordset", "Update or CancelUpdate without AddNew or Edit.")
            Dim cols As New List(Of String), params As New Dictionary(Of String, Object)
            For i As Integer = 0 To Names.Count - 1
                If dirty(i) Then cols.Add("[" & Names(i) & "]") : params("v" & params.Count) = buffer(i)
            Next
            Dim mode As Integer = editMode
            editMode = 0
            If mode = 2 Then
                Dim colList As String = String.Join(", ", cols)
                Dim values As String = String.Join(", ", Linq.Enumerable.Range(0, cols.Count).Select(Function(i) "@v" & i))
                db.Run(If(cols.Count = 0, "INSERT INTO [" & table & "] DEFAULT VALUES", "INSERT INTO [" & table & "] (" & colList & ") VALUES (" & values & ")"), params, False)
                Using cmd As SqliteCommand = db.Conn.CreateCommand()
                    cmd.CommandText = "SELECT last_insert_rowid()"
                    rowIds.Add(cmd.ExecuteScalar())
                End Using
                ' The cached row keeps DBNull in every column that was not set, even where the
                ' database filled in a default or an autonumber. DAO shows the values as they were
                ' stored.
                rows.Add(buffer) : deleted.Add(False)
            ElseIf cols.Count > 0 Then
                Dim sets As String = String.Join(", ", Linq.Enumerable.Range(0, cols.Count).Select(Function(i) cols(i) & " = @v" & i))
                params("id") = rowIds(pos)
                db.Run("UPDATE [" & table & "] SET " & sets & " WHERE rowid = @id", params, False)
                rows(pos) = buffer
            End If
        End Sub

        Public Sub CancelUpdate()
            If editMode = 0 Then Err.Raise(3020, "DAO.Recordset", "Update or CancelUpdate without AddNew or Edit.")
            editMode = 0
        End Sub

        Public Sub Delete()
            CheckUpdatable()
            Current()
            Dim params As New Dictionary(Of String, Object) From {{"id", rowIds(pos)}}
            db.Run("DELETE FROM [" & table & "] WHERE rowid = @id", params, False)
            deleted(pos) = True
        End Sub

        ''' <summary>Seek("=", key...) on a table-type recordset, by the columns of the index named in Index.</summary>
        Public Sub Seek(ByVal Comparison As String, ByVal ParamArray Keys() As Object)
            If type <> RecordsetTypeEnum.dbOpenTable Then Err.Raise(3251, "DAO.Recordset", "Operation is not supported for this type of object.")
            ' Only "=" is supported here. DAO's Seek also takes "<", "<=", ">=" and ">".
            If Comparison <> "=" Then Err.Raise(3251, "DAO.Recordset", "Operation is not supported for this type of object.")
            Dim cols As List(Of Integer) = IndexColumns()
            editMode = 0
            For r As Integer = 0 To rows.Count - 1
                If deleted(r) Then Continue For
                Dim all As Boolean = True
                For k As Integer = 0 To Math.Min(Keys.Length, cols.Count) - 1
                    If Not SameKey(rows(r)(cols(k)), Keys(k)) Then all = False : Exit For
                Next
                If all Then mNoMatch = False : pos = r : Return
            Next
            mNoMatch = True
        End Sub

        Private Function IndexColumns() As List(Of Integer)
            Dim cols As New List(Of Integer)
            Using cmd As SqliteCommand = db.Conn.CreateCommand()
                cmd.CommandText = "SELECT name FROM pragma_index_info((SELECT name FROM pragma_index_list(@t) WHERE name = @i COLLATE NOCASE)) ORDER BY seqno"
                cmd.Parameters.AddWithValue("@t", table) : cmd.Parameters.AddWithValue("@i", Index)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        cols.Add(Names.FindIndex(Function(n) String.Equals(n, r.GetString(0), StringComparison.OrdinalIgnoreCase)))
                    End While
                End Using
            End Using
            ' Access names the primary key's index "PrimaryKey"; an index named after its column is taken as that column.
            If cols.Count = 0 Then
                Dim c As Integer = Names.FindIndex(Function(n) String.Equals(n, Index, StringComparison.OrdinalIgnoreCase))
                If c >= 0 Then cols.Add(c) Else Err.Raise(3800, "DAO.Recordset", "'" & Index & "' is not an index in this table.")
            End If
            Return cols
        End Function

        Private Shared Function SameKey(ByVal a As Object, ByVal b As Object) As Boolean
            If TypeOf b Is Field Then b = CType(b, Field).Value
            If a Is Nothing OrElse TypeOf a Is DBNull OrElse b Is Nothing OrElse TypeOf b Is DBNull Then Return False
            Dim x, y As Double
            If Double.TryParse(Convert.ToString(a, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, x) AndAlso
               Double.TryParse(Convert.ToString(b, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, y) Then Return x = y
            Return String.Equals(Convert.ToString(a), Convert.ToString(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Sub Close()
            ' Only a pending Edit or AddNew is dropped, and the rows can still be read and moved
            ' through. In DAO, a closed Recordset raises an error when it is used.
            editMode = 0
        End Sub

        Friend Function Current() As Object()
            If pos < 0 OrElse pos >= rows.Count Then Err.Raise(3021, "DAO.Recordset", "No current record.")
            If deleted(pos) Then Err.Raise(3167, "DAO.Recordset", "Record is deleted.")
            Return rows(pos)
        End Function

        Friend Function GetValue(ByVal i As Integer) As Object
            If editMode <> 0 Then Return buffer(i)
            Return Current()(i)
        End Function

        Friend Sub SetValue(ByVal i As Integer, ByVal value As Object)
            If editMode = 0 Then Err.Raise(3020, "DAO.Recordset", "Update or CancelUpdate without AddNew or Edit.")
            If TypeOf value Is Field Then value = CType(value, Field).Value
            buffer(i) = If(value, DBNull.Value)
            dirty(i) = True
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            Me.rs = rs
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Dim i As Integer
                If TypeOf Index Is String Then
                    i = rs.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Else
                    i = CInt(Index)
                End If
                If i < 0 OrElse i >= rs.Names.Count Then Err.Raise(3265, "DAO.Fields", "Item not found in this collection.")
                Return New Field(rs, i)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return rs.Names.Count
            End Get
        End Property
    End Class

    ''' <summary>A field of the current record. As with DAO's default member, a Field used as a value converts as its Value.</summary>
    Public Class Field
        Implements IConvertible
        Private ReadOnly rs As Recordset
        Private ReadOnly i As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal i As Integer)
            Me.rs = rs
            Me.i = i
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return rs.Names(i)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return rs.GetValue(i)
            End Get
            Set(ByVal v As Object)
                rs.SetValue(i, v)
            End Set
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                Dim t As String = rs.DeclaredTypes(i).ToUpperInvariant()
                If t.StartsWith("LONG") OrElse t.StartsWith("INT") OrElse t = "COUNTER" Then Return DataTypeEnum.dbLong
                If t.StartsWith("SHORT") OrElse t = "SMALLINT" Then Return DataTypeEnum.dbInteger
                If t.StartsWith("YESNO") OrElse t.StartsWith("BIT") OrElse t.StartsWith("BOOL") Then Return DataTypeEnum.dbBoolean
                If t.StartsWith("DATE") OrElse t.StartsWith("TIME") Then Return DataTypeEnum.dbDate
                If t.StartsWith("DOUBLE") OrElse t.StartsWith("FLOAT") OrElse t.StartsWith("REAL") Then Return DataTypeEnum.dbDouble
                If t.StartsWith("SINGLE") Then Return DataTypeEnum.dbSingle
                If t.StartsWith("CURRENCY") OrElse t.StartsWith("MONEY") Then Return DataTypeEnum.dbCurrency
                If t.StartsWith("MEMO") OrElse t.StartsWith("LONGTEXT") Then Return DataTypeEnum.dbMemo
                ' A column with no declared type, such as a computed expression in a query,
                ' reports dbText here whatever its values are, and types missing from this enum,
                ' such as byte or binary, fall back to dbText too.
                Return DataTypeEnum.dbText
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Convert.ToString(Value)
        End Function

        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Convert.GetTypeCode(Value)
        End Function
        Public Function ToBoolean(ByVal p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Convert.ToBoolean(Value, p)
        End Function
        Public Function ToByte(ByVal p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Convert.ToByte(Value, p)
        End Function
        Public Function ToChar(ByVal p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Convert.ToChar(Value, p)
        End Function
        Public Function ToDateTime(ByVal p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Convert.ToDateTime(Value, p)
        End Function
        Public Function ToDecimal(ByVal p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Convert.ToDecimal(Value, p)
        End Function
        Public Function ToDouble(ByVal p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Convert.ToDouble(Value, p)
        End Function
        Public Function ToInt16(ByVal p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Convert.ToInt16(Value, p)
        End Function
        Public Function ToInt32(ByVal p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Convert.ToInt32(Value, p)
        End Function
        Public Function ToInt64(ByVal p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Convert.ToInt64(Value, p)
        End Function
        Public Function ToSByte(ByVal p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Convert.ToSByte(Value, p)
        End Function
        Public Function ToSingle(ByVal p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Convert.ToSingle(Value, p)
        End Function
        Public Overloads Function ToString(ByVal p As IFormatProvider) As String Implements IConvertible.ToString
            Return Convert.ToString(Value, p)
        End Function
        Public Function ToType(ByVal t As System.Type, ByVal p As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(Value, t, p)
        End Function
        Public Function ToUInt16(ByVal p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Convert.ToUInt16(Value, p)
        End Function
        Public Function ToUInt32(ByVal p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Convert.ToUInt32(Value, p)
        End Function
        Public Function ToUInt64(ByVal p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Convert.ToUInt64(Value, p)
        End Function
    End Class

End Namespace
