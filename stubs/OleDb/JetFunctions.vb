' Stand-in for System.Data.OleDb on machines without Jet/OLE DB (not Windows): the Jet functions
' the project's SQL calls, registered as SQLite functions through Mono.Data.Sqlite. Compiled only
' when the build is not on Windows; there the framework's own OleDb and Jet serve.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Register runs once, before the first connection is made; every SQLite connection opened
    ''' afterwards knows the functions below.
    ''' </summary>
    Friend Class JetFunctions
        Friend Shared Sub Register()
            For Each t In {GetType(JetLeft), GetType(JetLen), GetType(JetVal), GetType(JetIsNull), GetType(JetIsNumeric)}
                SqliteFunction.RegisterFunction(t)
            Next
        End Sub
    End Class

    ''' <summary>LEFT(text, n): the first n characters; Null stays Null.</summary>
    <SqliteFunction(Name:="LEFT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLeft
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Dim s = Convert.ToString(args(0))
            Return s.Substring(0, Math.Min(s.Length, Convert.ToInt32(args(1))))
        End Function
    End Class

    ''' <summary>Len(x): the length of x as text; Null stays Null.</summary>
    <SqliteFunction(Name:="Len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetLen
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Convert.ToString(args(0)).Length
        End Function
    End Class

    ''' <summary>Val(x): the number at the start of x as a Double, 0 when there is none.</summary>
    <SqliteFunction(Name:="Val", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetVal
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Conversion.Val(Convert.ToString(args(0), Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class

    ''' <summary>IsNull(x): 1 when x is Null, else 0.</summary>
    <SqliteFunction(Name:="IsNull", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetIsNull
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return If(IsDBNull(args(0)), 1, 0)
        End Function
    End Class

    ''' <summary>IsNumeric(x): 1 when x reads as a number, else 0 (Null too).</summary>
    <SqliteFunction(Name:="IsNumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetIsNumeric
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return If(Not IsDBNull(args(0)) AndAlso Information.IsNumeric(args(0)), 1, 0)
        End Function
    End Class

End Namespace
