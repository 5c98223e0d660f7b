Imports System.Globalization

Namespace cyrevan.script.common
    ''' <summary>
    ''' The value an element or a statement yields, tagged with the id of its result type. Success
    ''' False marks a value that is no valid answer, such as the result of a run that a statement
    ''' stopped.
    ''' </summary>
    Public Class Result
        Public TypeId As String
        Public Val As Object
        Public Success As Boolean = True

        Public Sub New()
        End Sub

        Public Sub New(o As Object)
            Val = o
        End Sub

        Public Sub New(o As Object, success As Boolean)
            Val = o
            Me.Success = success
        End Sub

        ''' <summary>
        ''' The wrapped object: a BoardInfo for "go.bot", an AutomationElement for
        ''' "winapp.element".
        ''' </summary>
        Public ReadOnly Property Obj As Object
            Get
                Return Val
            End Get
        End Property

        ''' <summary>
        ''' The rectangle a RectType result holds; Rectangle.Empty for any other value.
        ''' </summary>
        Public ReadOnly Property RectVal As Rectangle
            Get
                If TypeOf Val Is Rectangle Then
                    Return DirectCast(Val, Rectangle)
                End If
                Return Rectangle.Empty
            End Get
        End Property

        Public Overrides Function ToString() As String
            If Val Is Nothing Then
                Return String.Empty
            End If
            Return Convert.ToString(Val, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
