' Stand-in for SQL Server: the T-SQL functions SQLite lacks, registered as SQLite functions. Tradutor
' renames the calls (TRY_CAST -> sr_trycast, FORMAT -> sr_format, ...). Dates are kept as text in
' the form yyyy-MM-dd HH:mm:ss.fff, so they sort and compare as SQL Server's do.
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Module Funcoes

    Public Const FormatoData As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly Formatos As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-M-d",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyy-M-d H:m:s", "yyyy/M/d", "M/d/yyyy", "M/d/yyyy H:mm:ss"}
    Private ReadOnly Ingles As CultureInfo = CultureInfo.GetCultureInfo("en-US")
    Private _registradas As Boolean

    Public Sub Registrar()
        If _registradas Then Return
        SyncLock Formatos
            If _registradas Then Return
            For Each t In {GetType(FnCast), GetType(FnTryCast), GetType(FnLeft), GetType(FnFormat), GetType(FnConcat),
                           GetType(FnDateFromParts), GetType(FnEoMonth), GetType(FnYear), GetType(FnMonth), GetType(FnDay),
                           GetType(FnStuff), GetType(FnLen), GetType(FnCharIndex)}
                SqliteFunction.RegisterFunction(t)
            Next
            _registradas = True
        End SyncLock
    End Sub

    ''' <summary>The first error a function met in the running statement. An exception must not cross
    ''' SQLite's native frames, so the function returns NULL and Tradutor raises the error after the step.</summary>
    <ThreadStatic> Public ErroPendente As String

    Friend MustInherit Class FnBase
        Inherits SqliteFunction
        Protected MustOverride Function Calcular(args() As Object) As Object
        Public Overrides Function Invoke(args() As Object) As Object
            Try
                Return Calcular(args)
            Catch ex As Exception
                If ErroPendente Is Nothing Then ErroPendente = ex.Message
                Return DBNull.Value
            End Try
        End Function
    End Class

    Public Function LerData(s As String) As Date?
        Dim d As Date
        If Date.TryParseExact(s.Trim(), Formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Public Function TextoData(d As Date) As String
        Return d.ToString(FormatoData, CultureInfo.InvariantCulture)
    End Function

    Private Function DataDe(v As Object) As Date?
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        If TypeOf v Is Date Then Return CDate(v)
        Dim d = LerData(Convert.ToString(v, CultureInfo.InvariantCulture))
        If d Is Nothing Then Throw New FormatException($"Conversion failed when converting date and/or time from character string '{v}'.")
        Return d
    End Function

    Private Function Nulo(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    ''' <summary>CAST/CONVERT as SQL Server does them; Nothing when TRY_ and the value does not convert.</summary>
    Public Function Converter(v As Object, tipo As String, tentar As Boolean) As Object
        If Nulo(v) Then Return DBNull.Value
        Dim m = Regex.Match(tipo.Trim().ToUpperInvariant(), "^(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim nome = m.Groups(1).Value
        Dim arg1 = m.Groups(2).Value
        Dim escala = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
        Dim texto = TryCast(v, String)
        Dim falha = Function() As Object
                        If tentar Then Return DBNull.Value
                        Throw New FormatException($"Conversion failed when converting the value '{v}' to data type {tipo.ToLowerInvariant()}.")
                    End Function
        Select Case nome
            Case "INT", "INTEGER", "BIGINT", "SMALLINT", "TINYINT"
                Dim n As Long
                If texto IsNot Nothing Then
                    ' '' and blanks convert to 0, as in SQL Server.
                    If texto.Trim() = "" Then Return 0L
                    If Not Long.TryParse(texto.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, n) Then Return falha()
                ElseIf TypeOf v Is Double Then
                    n = CLng(Math.Truncate(CDbl(v)))
                Else
                    n = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                End If
                ' Only the int range is checked for INT, SMALLINT and TINYINT, so CAST('300' AS
                ' TINYINT) gives 300 here, where SQL Server raises an arithmetic overflow.
                If nome <> "BIGINT" AndAlso (n > Integer.MaxValue OrElse n < Integer.MinValue) Then Return falha()
                Return n
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY", "FLOAT", "REAL"
                Dim d As Decimal
                If texto IsNot Nothing Then
                    Dim estilo = NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite
                    If nome = "FLOAT" OrElse nome = "REAL" Then estilo = estilo Or NumberStyles.AllowExponent
                    ' Text is parsed as Decimal even for FLOAT and REAL, so values beyond about
                    ' 7.9E28 fail here, though SQL Server's float reaches 1.79E308.
                    If Not Decimal.TryParse(texto, estilo, CultureInfo.InvariantCulture, d) Then Return falha()
                Else
                    d = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                End If
                If nome = "DECIMAL" OrElse nome = "NUMERIC" Then d = Math.Round(d, escala, MidpointRounding.AwayFromZero)
                If nome.EndsWith("MONEY") Then d = Math.Round(d, 4, MidpointRounding.AwayFromZero)
                ' The result is a Double, so DECIMAL and MONEY lose the exact value SQL Server
                ' keeps.
                Return CDbl(d)
            Case "BIT"
                If texto IsNot Nothing Then
                    If texto.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                    If texto.Trim().Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
                    Dim n As Long
                    If Not Long.TryParse(texto.Trim(), n) Then Return falha()
                    Return If(n <> 0, 1L, 0L)
                End If
                Return If(Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0, 1L, 0L)
            Case "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME"
                ' Only text converts to a date type; SQL Server also casts a number to DATETIME,
                ' counting days after 1900-01-01.
                If texto Is Nothing Then Return falha()
                Dim d = LerData(texto)
                If d Is Nothing Then Return falha()
                Return TextoData(If(nome = "DATE", d.Value.Date, d.Value))
            Case Else
                ' Character types: numbers become text, and a length cuts the text.
                Dim s As String
                If TypeOf v Is Double Then
                    ' A Double keeps its round-trip digits (1234567.0 gives 1234567), where SQL
                    ' Server's default style gives at most six digits (1.23457e+006).
                    s = CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                Else
                    s = Convert.ToString(v, CultureInfo.InvariantCulture)
                End If
                Dim n As Integer
                If Integer.TryParse(arg1, n) AndAlso s.Length > n Then s = s.Substring(0, n)
                If arg1 = "" AndAlso s.Length > 30 Then s = s.Substring(0, 30)
                Return s
        End Select
    End Function

    <SqliteFunction(Name:="sr_cast", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FnCast
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            Return Converter(args(0), CStr(args(1)), False)
        End Function
    End Class

    <SqliteFunction(Name:="sr_trycast", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FnTryCast
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            Return Converter(args(0), CStr(args(1)), True)
        End Function
    End Class

    <SqliteFunction(Name:="sr_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FnLeft
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
            Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            Dim n = Convert.ToInt32(args(1))
            ' A negative length gives an empty string here; SQL Server's LEFT raises an invalid
            ' length error.
            Return If(n >= s.Length, s, s.Substring(0, Math.Max(0, n)))
        End Function
    End Class

    ''' <summary>FORMAT(value, format) with .NET format strings, in SQL Server's default language (us_english).</summary>
    <SqliteFunction(Name:="sr_format", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FnFormat
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
            Dim fmt = CStr(args(1))
            Dim v = args(0)
            ' Text is read as a date, since dates are kept as text; SQL Server's FORMAT rejects a
            ' character argument.
            If TypeOf v Is String Then Return DataDe(v).Value.ToString(fmt, Ingles)
            If TypeOf v Is Double Then Return CDec(CDbl(v)).ToString(fmt, Ingles)
            Return Convert.ToInt64(v).ToString(fmt, Ingles)
        End Function
    End Class

    <SqliteFunction(Name:="sr_concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class FnConcat
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            Return String.Concat(args.Select(Function(a) If(Nulo(a), "", If(TypeOf a Is Double, CDbl(a).ToString("R", CultureInfo.InvariantCulture), Convert.ToString(a, CultureInfo.InvariantCulture)))))
        End Function
    End Class

    <SqliteFunction(Name:="sr_datefromparts", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Friend Class FnDateFromParts
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If args.Any(AddressOf Nulo) Then Return DBNull.Value
            Return TextoData(New Date(Convert.ToInt32(args(0)), Convert.ToInt32(args(1)), Convert.ToInt32(args(2))))
        End Function
    End Class

    ''' <summary>
    ''' Only the one-argument form exists; SQL Server's EOMONTH also takes a month offset.
    ''' </summary>
    <SqliteFunction(Name:="sr_eomonth", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class FnEoMonth
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) Then Return DBNull.Value
            Dim d = DataDe(args(0)).Value
            Return TextoData(New Date(d.Year, d.Month, Date.DaysInMonth(d.Year, d.Month)))
        End Function
    End Class

    <SqliteFunction(Name:="sr_year", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class FnYear
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) Then Return DBNull.Value
            ' A number fails here, while SQL Server's YEAR reads it as days after 1900-01-01, so
            ' YEAR(0) is 1900.
            Return CLng(DataDe(args(0)).Value.Year)
        End Function
    End Class

    <SqliteFunction(Name:="sr_month", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class FnMonth
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) Then Return DBNull.Value
            Return CLng(DataDe(args(0)).Value.Month)
        End Function
    End Class

    <SqliteFunction(Name:="sr_day", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class FnDay
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) Then Return DBNull.Value
            Return CLng(DataDe(args(0)).Value.Day)
        End Function
    End Class

    ''' <summary>STUFF(text, start, length, insert): NULL when start is outside the text.</summary>
    <SqliteFunction(Name:="sr_stuff", Arguments:=4, FuncType:=FunctionType.Scalar)>
    Friend Class FnStuff
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) OrElse Nulo(args(1)) OrElse Nulo(args(2)) Then Return DBNull.Value
            Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            Dim ini = Convert.ToInt32(args(1))
            Dim n = Convert.ToInt32(args(2))
            If ini < 1 OrElse ini > s.Length OrElse n < 0 Then Return DBNull.Value
            Dim ins = If(Nulo(args(3)), "", Convert.ToString(args(3), CultureInfo.InvariantCulture))
            Return s.Substring(0, ini - 1) & ins & s.Substring(Math.Min(s.Length, ini - 1 + n))
        End Function
    End Class

    ''' <summary>LEN ignores trailing blanks.</summary>
    <SqliteFunction(Name:="sr_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class FnLen
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) Then Return DBNull.Value
            Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
        End Function
    End Class

    <SqliteFunction(Name:="sr_charindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FnCharIndex
        Inherits FnBase
        Protected Overrides Function Calcular(args() As Object) As Object
            If Nulo(args(0)) OrElse Nulo(args(1)) Then Return DBNull.Value
            ' The start position argument is not taken, and an empty search text gives 1 here,
            ' where SQL Server gives 0.
            Return CLng(Convert.ToString(args(1), CultureInfo.InvariantCulture).IndexOf(Convert.ToString(args(0), CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase) + 1)
        End Function
    End Class

End Module
