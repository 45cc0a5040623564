' Stand-in for Microsoft DAO 3.6 (see Engine.vb): Recordset, Fields and Field.
' A recordset holds its rows in memory with their rowid; Edit/AddNew/Update/Delete write through to the
' table at once (inside the workspace's transaction if one is open). A table-type recordset (opened from a
' table name) reads the table when it moves or seeks, so it sees the rows other recordsets wrote.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Text.RegularExpressions

Namespace DAO

    Public Class Recordset
        Private ReadOnly db As Database
        Private ReadOnly table As String            ' the table rows are written to, or Nothing (read-only)
        Private ReadOnly isTable As Boolean
        Private ReadOnly args As IDictionary(Of String, Object)
        Friend ReadOnly Cols As New List(Of Col)
        Private rows As List(Of Object())           ' element 0 is the rowid; Nothing: not read yet
        Private pos As Integer
        Private buf As Object(), mode As Integer    ' 1 Edit, 2 AddNew
        Private ReadOnly dirty As New HashSet(Of Integer)
        Private idx As String, idxCols As List(Of String)
        Public ReadOnly Property Fields As Fields
        Public ReadOnly Property Name As String
        Public ReadOnly Property NoMatch As Boolean

        ''' <summary>Table-type recordset on table t.</summary>
        Friend Sub New(ByVal d As Database, ByVal t As String)
            db = d : table = t : isTable = True : Name = t
            For Each c In db.File.Columns(t)
                Cols.Add(c)
            Next
            Fields = New Fields(Me)
        End Sub

        ''' <summary>Dynaset on Jet SQL (translated unless already done), updatable when it reads one table.</summary>
        Friend Sub New(ByVal d As Database, ByVal text As String, ByVal a As IDictionary(Of String, Object), Optional ByVal translated As Boolean = False)
            db = d : args = a : Name = text
            Dim s = If(translated, text, Jet.Translate(text, New List(Of String)))
            Dim m = Regex.Match(s, "^\s*SELECT\s+(?!DISTINCT\b).*?\bFROM\s+(\[[^\]]+\]|\w+)\s*(WHERE\b|ORDER\b|LIMIT\b|$)",
                                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim names As New List(Of String), decls As New List(Of String)
            ' A query with JOIN, GROUP BY, UNION or DISTINCT gets no write table here, so every
            ' Edit, AddNew and Delete on it raises 3027. In DAO, many dynasets over joined tables
            ' can be updated.
            If m.Success AndAlso Not Regex.IsMatch(s, "\b(JOIN|GROUP\s+BY|UNION)\b", RegexOptions.IgnoreCase) Then
                table = db.File.TableName(m.Groups(1).Value)
            End If
            If table IsNot Nothing Then
                Try
                    rows = db.File.Query(Regex.Replace(s, "^\s*SELECT\s+", "SELECT rowid, ", RegexOptions.IgnoreCase), args, names, decls)
                Catch ex As Mono.Data.Sqlite.SqliteException
                    table = Nothing
                    names.Clear() : decls.Clear()
                End Try
            End If
            If table Is Nothing Then
                rows = db.File.Query(s, args, names, decls)
                names.Insert(0, "") : decls.Insert(0, "")
                rows = rows.Select(Function(r) New Object() {Nothing}.Concat(r).ToArray()).ToList()
            End If
            Dim tcols = If(table Is Nothing, Nothing, db.File.Columns(table))
            For i = 1 To names.Count - 1
                Dim c As New Col(names(i), decls(i))
                If c.Type = 0 Then                       ' an expression: the type of its first value
                    Dim n = i
                    Dim v = rows.Select(Function(r) r(n)).FirstOrDefault(Function(x) Not TypeOf x Is DBNull)
                    c = New Col(names(i), If(TypeOf v Is Long OrElse TypeOf v Is Integer, "LONG",
                                          If(TypeOf v Is Double OrElse TypeOf v Is Decimal, "DOUBLE", "TEXT")))
                End If
                If tcols IsNot Nothing Then c = If(tcols.Find(Function(x) x.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase)), c)
                Cols.Add(c)
            Next
            For Each r In rows
                ConvertRow(r)
            Next
            Fields = New Fields(Me)
        End Sub

        Private Sub ConvertRow(ByVal r As Object())
            For i = 1 To r.Length - 1
                Try
                    r(i) = Jet.ToJet(r(i), Cols(i - 1).Type)
                Catch ex As Runtime.InteropServices.COMException      ' a stored value of another type stays as it is
                End Try
            Next
        End Sub

        Private Function Load(ByVal where As String, ByVal a As IDictionary(Of String, Object), ByVal desc As Boolean) As List(Of Object())
            Dim order = If(idxCols Is Nothing, "rowid", String.Join(", ", idxCols.Select(Function(c) "[" & c & "]" & If(desc, " DESC", ""))) & ", rowid")
            Dim sel = "SELECT rowid, " & String.Join(", ", Cols.Select(Function(c) "[" & c.Name & "]"))
            Dim r = db.File.Query(sel & " FROM [" & table & "]" & where & " ORDER BY " & order, a, Nothing, Nothing)
            For Each row In r
                ConvertRow(row)
            Next
            Return r
        End Function

        Private ReadOnly Property Data As List(Of Object())
            Get
                If rows Is Nothing Then rows = Load("", Nothing, False) : pos = 0
                Return rows
            End Get
        End Property

        ''' <summary>The current row's value (the edit buffer while editing).</summary>
        Friend Function GetValue(ByVal i As Integer) As Object
            If mode <> 0 Then Return buf(i + 1)
            If pos < 0 OrElse pos >= Data.Count Then Throw Jet.Err(3021, "No current record.")
            Return Data(pos)(i + 1)
        End Function

        Friend Sub SetValue(ByVal i As Integer, ByVal v As Object)
            If mode = 0 Then Throw Jet.Err(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim c = Cols(i)
            If table Is Nothing OrElse Not db.File.Columns(table).Contains(c) Then Throw Jet.Err(3164, "Field cannot be updated.")
            v = Jet.ToJet(v, c.Type)
            If c.Type = 10 AndAlso Not TypeOf v Is DBNull AndAlso CStr(v).Length > c.Size Then
                Throw Jet.Err(3163, "The field is too small to accept the amount of data you attempted to add.  Try inserting or pasting less data.")
            End If
            buf(i + 1) = v
            dirty.Add(i)
        End Sub

        Default Public Property Item(ByVal Index As Object) As Object
            Get
                Return Fields(Index)
            End Get
            Set(ByVal value As Object)
                Fields(Index).Value = value
            End Set
        End Property

        Public Property Index As String
            Get
                Return idx
            End Get
            Set(ByVal value As String)
                idxCols = db.File.IndexColumns(table, value)
                idx = value
                rows = Nothing : mode = 0
            End Set
        End Property

        ''' <summary>Finds the first record (in index order) whose leading index columns compare with the keys.</summary>
        Public Sub Seek(ByVal Comparison As String, ByVal Key1 As Object, Optional ByVal Key2 As Object = Nothing,
                        Optional ByVal Key3 As Object = Nothing, Optional ByVal Key4 As Object = Nothing)
            If idxCols Is Nothing Then Throw Jet.Err(3019, "Operation invalid without a current index.")
            Dim keys = New Object() {Key1, Key2, Key3, Key4}.Take(Math.Min(idxCols.Count, 4)).ToList()
            While keys.Count > 1 AndAlso keys(keys.Count - 1) Is Nothing
                keys.RemoveAt(keys.Count - 1)
            End While
            Dim a As New Dictionary(Of String, Object), lhs As New List(Of String), rhs As New List(Of String), eq As New List(Of String)
            For k = 0 To keys.Count - 1
                Dim nm = idxCols(k)
                Dim c = Cols.Find(Function(x) x.Name.Equals(nm, StringComparison.OrdinalIgnoreCase))
                Dim v = Jet.ToDb(Jet.ToJet(If(keys(k), ""), c.Type))
                a("@k" & k) = v
                Dim coll = If(c.Type = 10 OrElse c.Type = 12, " COLLATE NOCASE", "")
                lhs.Add("[" & nm & "]" & coll) : rhs.Add("@k" & k)
                eq.Add(If(TypeOf v Is DBNull, "[" & nm & "] IS NULL", "[" & nm & "] = @k" & k & coll))
            Next
            Dim op = Comparison.Trim()
            Dim where = If(op = "=", String.Join(" AND ", eq), "(" & String.Join(", ", lhs) & ") " & op & " (" & String.Join(", ", rhs) & ")")
            ' Only the rows that meet the comparison are kept, so MoveNext after a Seek runs
            ' through those matches and then reaches EOF. In DAO, Seek only positions the
            ' recordset, and MoveNext goes on to the next record of the whole table in index
            ' order.
            rows = Load(" WHERE " & where, a, op.StartsWith("<"))
            pos = 0 : mode = 0
            _NoMatch = rows.Count = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= Data.Count
            End Get
        End Property

        ''' <summary>
        ''' For a dynaset this is the full row count as soon as it is opened. In DAO it counts only
        ''' the records accessed so far until MoveLast has been called.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                If isTable Then Return CInt(db.File.Scalar("SELECT COUNT(*) FROM [" & table & "]"))
                Return Data.Count
            End Get
        End Property

        Public Sub MoveFirst()
            If isTable Then rows = Nothing
            mode = 0 : pos = 0
            If Data.Count = 0 Then Throw Jet.Err(3021, "No current record.")
        End Sub

        ''' <summary>
        ''' Options is ignored here. In DAO, passing dbRunAsync runs the move asynchronously.
        ''' </summary>
        Public Sub MoveLast(Optional ByVal Options As Integer = 0)
            If isTable Then rows = Nothing
            mode = 0 : pos = Data.Count - 1
            If Data.Count = 0 Then Throw Jet.Err(3021, "No current record.")
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw Jet.Err(3021, "No current record.")
            mode = 0 : pos += 1
        End Sub

        Private Function RowArgs(ByVal rid As Object) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"@rid", rid}}
        End Function

        Public Sub Edit()
            If table Is Nothing Then Throw Jet.Err(3027, "Cannot update. Database or object is read-only.")
            If pos < 0 OrElse pos >= Data.Count Then Throw Jet.Err(3021, "No current record.")
            ' Read the row again: another recordset may have changed it since this one was read.
            Dim fresh = db.File.Query("SELECT rowid, " & String.Join(", ", Cols.Select(Function(c) BaseCol(c))) &
                                      " FROM [" & table & "] WHERE rowid = @rid", RowArgs(Data(pos)(0)), Nothing, Nothing)
            If fresh.Count = 0 Then Throw Jet.Err(3167, "Record is deleted.")
            ConvertRow(fresh(0))
            For i = 1 To fresh(0).Length - 1
                If Not db.File.Columns(table).Contains(Cols(i - 1)) Then fresh(0)(i) = Data(pos)(i)
            Next
            Data(pos) = fresh(0)
            buf = CType(fresh(0).Clone(), Object())
            mode = 1 : dirty.Clear()
        End Sub

        Private Function BaseCol(ByVal c As Col) As String
            Return If(db.File.Columns(table).Contains(c), "[" & c.Name & "]", "NULL")
        End Function

        ''' <summary>A new record with the column defaults; the AutoNumber is given at once.</summary>
        Public Sub AddNew()
            If table Is Nothing Then Throw Jet.Err(3027, "Cannot update. Database or object is read-only.")
            ReDim buf(Cols.Count)
            dirty.Clear()
            For i = 0 To Cols.Count - 1
                Dim c = Cols(i)
                buf(i + 1) = Jet.ToJet(c.Dflt, c.Type)
                If c.Type = 1 AndAlso TypeOf buf(i + 1) Is DBNull Then buf(i + 1) = False : dirty.Add(i)   ' Yes/No is never Null
                If c.Counter Then
                    buf(i + 1) = CInt(db.File.Scalar("SELECT IFNULL(MAX([" & c.Name & "]), 0) + 1 FROM [" & table & "]"))
                    dirty.Add(i)
                End If
            Next
            mode = 2
        End Sub

        ''' <summary>
        ''' UpdateType and Force are ignored here, so batch updates and forced overwrites work no
        ''' differently from a regular update. DAO honours both where the workspace supports them.
        ''' </summary>
        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            If mode = 0 Then Throw Jet.Err(3020, "Update or CancelUpdate without AddNew or Edit.")
            Dim a As New Dictionary(Of String, Object), names As New List(Of String)
            For Each i In dirty
                a("@p" & i) = Jet.ToDb(buf(i + 1))
                names.Add("[" & Cols(i).Name & "]")
            Next
            Dim ps = dirty.Select(Function(i) "@p" & i).ToList()
            If mode = 1 Then
                If names.Count > 0 Then
                    a("@rid") = buf(0)
                    db.File.Exec("UPDATE [" & table & "] SET " & String.Join(", ", names.Zip(ps, Function(n, p) n & " = " & p)) & " WHERE rowid = @rid", a)
                End If
                Data(pos) = buf
            Else
                ' The table's AutoNumber is given even when this recordset does not show it.
                For Each c In db.File.Columns(table).Where(Function(x) x.Counter AndAlso Not Cols.Contains(x))
                    names.Add("[" & c.Name & "]")
                    ps.Add("(SELECT IFNULL(MAX([" & c.Name & "]), 0) + 1 FROM [" & table & "])")
                Next
                db.File.Exec(If(names.Count = 0, "INSERT INTO [" & table & "] DEFAULT VALUES",
                                "INSERT INTO [" & table & "] (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", ps) & ")"), a)
                Dim rid = db.File.Scalar("SELECT last_insert_rowid()")
                Dim fresh = db.File.Query("SELECT rowid, " & String.Join(", ", Cols.Select(Function(c) BaseCol(c))) &
                                          " FROM [" & table & "] WHERE rowid = @rid", RowArgs(rid), Nothing, Nothing)
                ConvertRow(fresh(0))
                If rows IsNot Nothing Then rows.Add(fresh(0))      ' a table not read yet will show it when read
            End If
            mode = 0 : dirty.Clear()
        End Sub

        Public Sub Delete()
            If table Is Nothing Then Throw Jet.Err(3027, "Cannot update. Database or object is read-only.")
            If pos < 0 OrElse pos >= Data.Count Then Throw Jet.Err(3021, "No current record.")
            db.File.Exec("DELETE FROM [" & table & "] WHERE rowid = @rid", RowArgs(Data(pos)(0)))
            Data.RemoveAt(pos)
            ' After a Delete, the field values read back here are those of the previous row, or
            ' raise 3021 at the first row. In DAO the deleted record stays current, and reading it
            ' raises 3167 until the recordset moves.
            pos -= 1 : mode = 0     ' the next MoveNext reaches the record after the deleted one
        End Sub

        ''' <summary>
        ''' Only a pending Edit or AddNew is dropped here, and the recordset stays usable. In DAO,
        ''' any use of a closed Recordset raises an error.
        ''' </summary>
        Public Sub Close()
            mode = 0
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly list As List(Of Field)

        Friend Sub New(ByVal rs As Recordset)
            list = Enumerable.Range(0, rs.Cols.Count).Select(Function(i) New Field(rs, i)).ToList()
        End Sub

        Friend Sub New(ByVal l As List(Of Field))
            list = l
        End Sub

        ''' <summary>A field by name (any case) or by ordinal.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Index = Jet.Unwrap(Index)
                If TypeOf Index Is String Then
                    Dim nm = CStr(Index)
                    Dim f = list.Find(Function(x) x.Name.Equals(nm, StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Throw Jet.Err(3265, "Item not found in this collection.")
                    Return f
                End If
                Dim n = CInt(Index)
                If n < 0 OrElse n >= list.Count Then Throw Jet.Err(3265, "Item not found in this collection.")
                Return list(n)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    ''' <summary>A field of the current record. It also behaves as its value (conversions, IConvertible),
    ''' so rs!X and rs("X") work in expressions as in VB6.</summary>
    Public Class Field
        Implements IConvertible
        Private ReadOnly rs As Recordset, ord As Integer, col As Col

        Friend Sub New(ByVal r As Recordset, ByVal i As Integer)
            rs = r : ord = i : col = r.Cols(i)
        End Sub

        Friend Sub New(ByVal name As String)           ' a field of an Index: a name only
            col = New Col(name, "")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return col.Name
            End Get
        End Property

        Public ReadOnly Property Type As Integer
            Get
                Return col.Type
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return col.Size
            End Get
        End Property

        Public Property Value As Object
            Get
                Return rs.GetValue(ord)
            End Get
            Set(ByVal v As Object)
                rs.SetValue(ord, v)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function

        ' Operators on the values, for rs!X and Fields(..) used in expressions (also found by late binding).
        Private Shared Function U(ByVal x As Object) As Object
            Return If(TypeOf x Is Field, DirectCast(x, Field).Value, x)
        End Function
        Public Shared Operator =(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator =(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator =(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator <>(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectNotEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator <>(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectNotEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator <>(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectNotEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator <(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectLess(U(a), U(b), False)
        End Operator
        Public Shared Operator <(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectLess(U(a), U(b), False)
        End Operator
        Public Shared Operator <(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectLess(U(a), U(b), False)
        End Operator
        Public Shared Operator >(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectGreater(U(a), U(b), False)
        End Operator
        Public Shared Operator >(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectGreater(U(a), U(b), False)
        End Operator
        Public Shared Operator >(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectGreater(U(a), U(b), False)
        End Operator
        Public Shared Operator <=(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectLessEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator <=(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectLessEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator <=(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectLessEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator >=(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectGreaterEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator >=(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectGreaterEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator >=(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectGreaterEqual(U(a), U(b), False)
        End Operator
        Public Shared Operator &(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.ConcatenateObject(U(a), U(b))
        End Operator
        Public Shared Operator &(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.ConcatenateObject(U(a), U(b))
        End Operator
        Public Shared Operator &(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.ConcatenateObject(U(a), U(b))
        End Operator
        Public Shared Operator +(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.AddObject(U(a), U(b))
        End Operator
        Public Shared Operator +(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.AddObject(U(a), U(b))
        End Operator
        Public Shared Operator +(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.AddObject(U(a), U(b))
        End Operator
        Public Shared Operator -(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.SubtractObject(U(a), U(b))
        End Operator
        Public Shared Operator -(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.SubtractObject(U(a), U(b))
        End Operator
        Public Shared Operator -(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.SubtractObject(U(a), U(b))
        End Operator
        Public Shared Operator *(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.MultiplyObject(U(a), U(b))
        End Operator
        Public Shared Operator *(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.MultiplyObject(U(a), U(b))
        End Operator
        Public Shared Operator *(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.MultiplyObject(U(a), U(b))
        End Operator
        Public Shared Operator /(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.DivideObject(U(a), U(b))
        End Operator
        Public Shared Operator /(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.DivideObject(U(a), U(b))
        End Operator
        Public Shared Operator /(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.DivideObject(U(a), U(b))
        End Operator
        Public Shared Operator And(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.AndObject(U(a), U(b))
        End Operator
        Public Shared Operator And(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.AndObject(U(a), U(b))
        End Operator
        Public Shared Operator And(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.AndObject(U(a), U(b))
        End Operator
        Public Shared Operator Or(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.OrObject(U(a), U(b))
        End Operator
        Public Shared Operator Or(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.OrObject(U(a), U(b))
        End Operator
        Public Shared Operator Or(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.OrObject(U(a), U(b))
        End Operator
        Public Shared Operator Not(ByVal a As Field) As Object
            Return Operators.NotObject(a.Value)
        End Operator
        Public Shared Operator -(ByVal a As Field) As Object
            Return Operators.NegateObject(a.Value)
        End Operator

        Public Shared Narrowing Operator CType(ByVal f As Field) As String
            Return CStr(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Double
            Return CDbl(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Integer
            Return CInt(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Boolean
            Return CBool(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Date
            Return CDate(f.Value)
        End Operator

        Private ReadOnly Property V As IConvertible
            Get
                Return CType(Value, IConvertible)
            End Get
        End Property

        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Convert.GetTypeCode(Value)
        End Function
        Public Function ToBoolean(ByVal p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return V.ToBoolean(p)
        End Function
        Public Function ToByte(ByVal p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return V.ToByte(p)
        End Function
        Public Function ToChar(ByVal p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return V.ToChar(p)
        End Function
        Public Function ToDateTime(ByVal p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return V.ToDateTime(p)
        End Function
        Public Function ToDecimal(ByVal p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return V.ToDecimal(p)
        End Function
        Public Function ToDouble(ByVal p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return V.ToDouble(p)
        End Function
        Public Function ToInt16(ByVal p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return V.ToInt16(p)
        End Function
        Public Function ToInt32(ByVal p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return V.ToInt32(p)
        End Function
        Public Function ToInt64(ByVal p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return V.ToInt64(p)
        End Function
        Public Function ToSByte(ByVal p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return V.ToSByte(p)
        End Function
        Public Function ToSingle(ByVal p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return V.ToSingle(p)
        End Function
        Public Function ToString1(ByVal p As IFormatProvider) As String Implements IConvertible.ToString
            Return V.ToString(p)
        End Function
        Public Function ToType(ByVal t As Type, ByVal p As IFormatProvider) As Object Implements IConvertible.ToType
            Return V.ToType(t, p)
        End Function
        Public Function ToUInt16(ByVal p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return V.ToUInt16(p)
        End Function
        Public Function ToUInt32(ByVal p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return V.ToUInt32(p)
        End Function
        Public Function ToUInt64(ByVal p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return V.ToUInt64(p)
        End Function
    End Class

End Namespace
