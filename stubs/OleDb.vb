' Stand-in for System.Data.OleDb with Oracle (Provider=MSDAORA) behind it, which can't
' be had here: only the members that the page calls. It hands the page's own SQL to the
' SQLite file App_Data/<Data Source>.db through Mono.Data.Sqlite and gives SQLite what of
' Oracle that SQL uses: NVL, DECODE, TO_DATE, TO_CHAR, TO_NUMBER, SYSDATE, DUAL and
' "rownum = 1". A DATE is a Julian day number, so a date less a date gives days.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb
    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        Shared Sub New()
            For Each oracleFunction As Type In New Type() {GetType(Nvl), GetType(Decode), GetType(ToDate), GetType(ToChar), GetType(ToNumber), GetType(SysDate)}
                SqliteFunction.RegisterFunction(oracleFunction)
            Next
        End Sub

        Public Sub Open()
            Dim source As String = Regex.Match(ConnectionString, "Data Source=([^;]*)").Groups(1).Value.Trim
            ' Only Data Source is read from the connection string, and App_Data/<source>.db must
            ' already exist; Provider and every other key are ignored, whereas the real
            ' OleDbConnection hands the whole string to the named provider.
            Sqlite = New SqliteConnection("Data Source=" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", source & ".db") & ";FailIfMissing=True;DateTimeFormat=JulianDay")
            Sqlite.Open()
            Using dual As New SqliteCommand("CREATE TEMP VIEW DUAL AS SELECT 'X' AS DUMMY", Sqlite)
                dual.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            ' Closing a connection that was never opened throws here, since Sqlite is still
            ' Nothing; the real OleDbConnection.Close does nothing in that case.
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        ' SYSDATE becomes a call; "rownum = 1" keeps the first row. String literals stay as they are.
        Friend Function ToSqlite() As SqliteCommand
            Dim firstRow As Boolean = False
            Dim sql As String = Regex.Replace(CommandText, "('[^']*')|\bSYSDATE\b|\brownum\s*=\s*1\b", Function(m As Match)
                                                                                                     If m.Groups(1).Success Then Return m.Value
                                                                                                     If m.Value.ToUpper = "SYSDATE" Then Return "SYSDATE()"
                                                                                                     firstRow = True
                                                                                                     Return "1 = 1"
                                                                                                 End Function, RegexOptions.IgnoreCase)
            ' LIMIT 1 goes at the end of the whole statement, wherever rownum = 1 stood in it.
            If firstRow Then sql &= " LIMIT 1"
            Return New SqliteCommand(sql, Connection.Sqlite)
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Function GetValue(ByVal ordinal As Integer) As Object
            Return reader.GetValue(ordinal)
        End Function

        Public Sub Close()
            reader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            ' Open must have been called first, since the command takes Connection.Sqlite; the
            ' real Fill opens a closed connection itself and closes it again afterwards.
            Using adapter As New SqliteDataAdapter(SelectCommand.ToSqlite())
                Return adapter.Fill(dataSet, srcTable)
            End Using
        End Function
    End Class

    ' Oracle's DATE as SQLite holds it here: a Julian day number, to the second.
    Friend Module OracleDate
        Private Const JulianDayOfYearOne As Double = 1721425.5

        Function FromDateTime(ByVal value As DateTime) As Double
            Return Math.Round(value.Ticks / TimeSpan.TicksPerSecond) / 86400 + JulianDayOfYearOne
        End Function

        Function ToDateTime(ByVal julianDay As Double) As DateTime
            Return New DateTime(CLng(Math.Round((julianDay - JulianDayOfYearOne) * 86400)) * TimeSpan.TicksPerSecond)
        End Function

        ' Oracle's empty string is NULL.
        Function IsNull(ByVal value As Object) As Boolean
            Return IsDBNull(value) OrElse value Is Nothing OrElse (TypeOf value Is String AndAlso value = "")
        End Function
    End Module

    <SqliteFunction(Name:="NVL", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class Nvl
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return args(1)
            Return args(0)
        End Function
    End Class

    ' DECODE(expr, search, result [, search, result ...] [, default]); NULL matches NULL.
    <SqliteFunction(Name:="DECODE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class Decode
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            For i As Integer = 1 To args.Length - 2 Step 2
                If IsNull(args(0)) OrElse IsNull(args(i)) Then
                    If IsNull(args(0)) And IsNull(args(i)) Then Return args(i + 1)
                ElseIf Not TypeOf args(0) Is String And Not TypeOf args(i) Is String Then
                    If CDbl(args(0)) = CDbl(args(i)) Then Return args(i + 1)
                ElseIf CStr(args(0)) = CStr(args(i)) Then
                    Return args(i + 1)
                End If
            Next
            If args.Length Mod 2 = 0 Then Return args(args.Length - 1)
            Return DBNull.Value
        End Function
    End Class

    ' TO_DATE(text, format): the fields of the format in order, punctuation of the text
    ' optional; a format without a year takes the current year, without a month the current month.
    <SqliteFunction(Name:="TO_DATE", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class ToDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Dim digits As String = Regex.Replace(CStr(args(0)), "\D", "")
            Dim parts As New Dictionary(Of String, Integer) From {{"yyyy", Now.Year}, {"mm", Now.Month}, {"dd", 1}, {"hh24", 0}, {"mi", 0}}
            Dim position As Integer = 0
            For Each field As Match In Regex.Matches(LCase(args(1)), "yyyy|mm|dd|hh24|mi")
                Dim width As Integer = If(field.Value = "yyyy", 4, 2)
                parts(field.Value) = CInt(digits.Substring(position, width))
                position += width
            Next
            Return FromDateTime(New DateTime(parts("yyyy"), parts("mm"), parts("dd"), parts("hh24"), parts("mi"), 0))
        End Function
    End Class

    ' TO_CHAR(date, format) or TO_CHAR(number).
    <SqliteFunction(Name:="TO_CHAR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class ToChar
        Inherits SqliteFunction
        Private Shared ReadOnly DateFields As New Dictionary(Of String, String) From {{"YYYY", "yyyy"}, {"MM", "MM"}, {"DD", "dd"}, {"HH24", "HH"}, {"MI", "mm"}}
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            If args.Length = 1 Then Return Convert.ToString(args(0), CultureInfo.InvariantCulture)
            Dim format As String = Regex.Replace(UCase(args(1)), "YYYY|MM|DD|HH24|MI", Function(m As Match) DateFields(m.Value))
            Return ToDateTime(CDbl(args(0))).ToString(format, CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="TO_NUMBER", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class ToNumber
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsNull(args(0)) Then Return DBNull.Value
            Return Convert.ToDouble(args(0), CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="SYSDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class SysDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return FromDateTime(Now)
        End Function
    End Class
End Namespace
