Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.Resources

Namespace cyrevan.script.common
    ''' <summary>
    ''' A type that results can have; the types are exported through MEF.
    ''' </summary>
    Public Interface IResultType
        ''' <summary>
        ''' Resolvers name result types by this id in SubjectTypeIds and ResultTypeIds, and
        ''' FindResolvers compares each trimmed entry to it exactly, with case.
        ''' </summary>
        ReadOnly Property TypeId As String
        ReadOnly Property Name As String
        ReadOnly Property SuperTypeId As String
        ReadOnly Property IsReferenceType As Boolean
        ReadOnly Property GetResourceManager As ResourceManager
    End Interface

    ''' <summary>
    ''' Supplies the defaults: no supertype (the empty string), not a reference type, and no
    ''' resource manager, so the concrete types override only TypeId and Name.
    ''' </summary>
    Public MustInherit Class AbstractResultType
        Implements IResultType

        Public MustOverride ReadOnly Property TypeId As String Implements IResultType.TypeId
        Public MustOverride ReadOnly Property Name As String Implements IResultType.Name

        Public Overridable ReadOnly Property SuperTypeId As String Implements IResultType.SuperTypeId
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable ReadOnly Property IsReferenceType As Boolean Implements IResultType.IsReferenceType
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property GetResourceManager As ResourceManager Implements IResultType.GetResourceManager
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The Export attribute makes a MEF catalog over this assembly yield the class as an
    ''' IResultType, in the same way ResolverFactory gathers the exported resolvers.
    ''' </summary>
    <Export(GetType(IResultType))>
    Public Class EmptyType
        Inherits AbstractResultType

        ''' <summary>The subject type of the first element of a statement.</summary>
        Public Shared ReadOnly Property Id As String
            Get
                Return "common.empty"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Empty"
            End Get
        End Property

        ''' <summary>
        ''' Val stays Nothing, so ToString gives the empty string while Success stays True.
        ''' </summary>
        Public Shared Function Result() As Result
            Return New Result() With {.TypeId = Id}
        End Function
    End Class

    <Export(GetType(IResultType))>
    Public Class StringType
        Inherits AbstractResultType

        Public Shared ReadOnly Property Id As String
            Get
                Return "common.string"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "String"
            End Get
        End Property

        ''' <summary>A new result holding the empty string; callers may set its Val.</summary>
        Public Shared Function Result() As Result
            Return Result(String.Empty)
        End Function

        Public Shared Function Result(s As String) As Result
            ' Every call builds a new Result, so setting Val on one returned result changes no
            ' other.
            Return New Result(s) With {.TypeId = Id}
        End Function
    End Class

    <Export(GetType(IResultType))>
    Public Class BooleanType
        Inherits AbstractResultType

        Public Shared ReadOnly Property Id As String
            Get
                Return "common.boolean"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Boolean"
            End Get
        End Property

        Public Shared Function Result(b As Boolean) As Result
            Return New Result(b) With {.TypeId = Id}
        End Function

        ''' <summary>
        ''' Each read builds a fresh Result rather than handing out a shared instance, so a caller
        ''' that changes its Val or Success affects no other holder.
        ''' </summary>
        Public Shared ReadOnly Property TrueResult As Result
            Get
                Return Result(True)
            End Get
        End Property

        Public Shared ReadOnly Property FalseResult As Result
            Get
                Return Result(False)
            End Get
        End Property
    End Class

    <Export(GetType(IResultType))>
    Public Class IntegerType
        Inherits AbstractResultType

        Public Shared ReadOnly Property Id As String
            Get
                Return "common.integer"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Integer"
            End Get
        End Property

        ''' <summary>A new result holding 0; callers may set its Val.</summary>
        Public Shared Function Result() As Result
            Return Result(0)
        End Function

        Public Shared Function Result(i As Integer) As Result
            ' The Integer is boxed in Val, and Result.ToString formats it with the invariant
            ' culture.
            Return New Result(i) With {.TypeId = Id}
        End Function
    End Class

    <Export(GetType(IResultType))>
    Public Class RectType
        Inherits AbstractResultType

        Public Shared ReadOnly Property Id As String
            Get
                Return "common.rect"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Rectangle"
            End Get
        End Property

        ''' <summary>
        ''' Parses "(left,top,width,height)", decimals allowed (as SaveBoard writes a window's
        ''' bounds). Text that is not four numbers gives Rectangle.Empty as RectVal.
        ''' </summary>
        Public Shared Function Result(s As String) As Result
            ' This stays Empty for null input or for text that fails the checks below. The
            ' returned Result still carries RectType's id and Success True, and a parsed
            ' "(0,0,0,0)" gives the same RectVal as a failure.
            Dim rect As Rectangle = Rectangle.Empty
            If s IsNot Nothing Then
                ' Outer white space goes first, then every leading "(" and every trailing ")", so
                ' "((1,2,3,4))" parses too. Spaces around each number are removed later by the
                ' per-part Trim.
                Dim parts As String() = s.Trim().TrimStart("("c).TrimEnd(")"c).Split(","c)
                ' Visual Basic array bounds are inclusive, so v(3) has four slots, one for each
                ' part.
                Dim v(3) As Double
                ' Exactly four parts are needed, and All stops at the first part that fails, so
                ' "(1,2,3)" or "(1,2,x,4)" gives Empty. The invariant culture with
                ' NumberStyles.Float makes "." the decimal point and allows a sign and an
                ' exponent, so a comma can only act as a separator.
                If parts.Length = 4 AndAlso Enumerable.Range(0, 4).All(
                    Function(i) Double.TryParse(parts(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v(i))) Then
                    ' Math.Round rounds halves to the even neighbour, so "(10.4, 20.6, 300.5,
                    ' 41.5)" gives left 10, top 21, width 300 and height 42. A value outside the
                    ' Integer range makes CInt throw an OverflowException.
                    rect = New Rectangle(CInt(Math.Round(v(0))), CInt(Math.Round(v(1))), CInt(Math.Round(v(2))), CInt(Math.Round(v(3))))
                End If
            End If
            Return New Result(rect) With {.TypeId = Id}
        End Function
    End Class
End Namespace
