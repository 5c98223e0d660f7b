' Turns a Windows UI Automation element into a go board object by handing it to
' GoUtils.FindGoBoard together with an optional screen rectangle and an optional file or folder
' path. The single action first decides what its argument means: text that RectType parses to a
' non-empty rectangle limits the area, and anything else is taken as a path. A missing path falls
' back to the script folder when that folder exists, and a relative file name is joined to the
' script folder only when the joined file exists. A found board becomes a GoBot result.
Imports System.ComponentModel.Composition
Imports Cyrevan.Script.Common
Imports Cyrevan.Script.Common.ScriptUtils
Imports Cyrevan.Script.Go.Utils
Imports Cyrevan.Script.Winapp
Imports System.Windows.Automation


Namespace resolvers

    <Export(GetType(IElementResolver))> _
    Public Class ToGoBotResolver : Inherits AbstractGoElementResolver

        Public Sub New()
        End Sub

        Protected Overrides Sub InitializeMetadata()
            'register <element>.togobot
            Dim action_noparam As New action_noparam(ResolverActionAttributes.None)
            _actions.Add(action_noparam)

        End Sub

        Public Shared ReadOnly Property Id() As String
            Get
                Return "go.togobot"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId() As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "togobot"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return WinappElementType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "togobot"
            End Get
        End Property

        Public Class action_noparam : Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("noparam", attributes, WinappElementType.Id, Cyrevan.Script.Go.GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Boolean
                ' Zero or one argument is accepted.
                Return accessor.Has0Params OrElse accessor.Has1Params
            End Function

            Public Overrides Function Execute(resolver As Common.IElementResolver, scope As Common.Scope, context As Common.ElementContext, accessor As Common.ElementAccessor) As Object
                ' Both the type id and the runtime type of the object must match; if either check
                ' fails, nothing is set.
                If accessor.prev.result.TypeId = WinappElementType.Id Then
                    If TypeOf (accessor.prev.result.Obj) Is AutomationElement Then
                        Dim ele As AutomationElement = accessor.prev.result.Obj
                        ' Rectangle.Empty stands for no area and is passed to FindGoBoard
                        ' unchanged when no rectangle is given.
                        Dim rect As Rectangle = Rectangle.Empty
                        Dim param1 As String = String.Empty
                        Dim param2 As String = String.Empty

                        If accessor.Has1Params Then
                            param1 = UndoubleQuotes(accessor.param1)
                            Dim rectResult As Result = RectType.Result(param1)
                            ' Example: an argument that parses as a rectangle sets rect and leaves
                            ' param2 empty, so the script-folder default below applies; any other
                            ' text becomes param2.
                            If Not rectResult.RectVal.IsEmpty Then
                                rect = rectResult.RectVal
                            Else
                                ' param1 is a file name or a path
                                param2 = param1
                            End If
                        End If
                        If accessor.Has2Params Then
                            ' A second argument is used as the path only when the first was not
                            ' already taken as one.
                            If String.IsNullOrEmpty(param2) Then
                                param2 = UndoubleQuotes(accessor.param2)
                            End If
                        End If

                        Try
                            Dim newBoard As BoardInfo = Nothing
                            If String.IsNullOrEmpty(param2) Then
                                ' default to ScriptFolder
                                Dim scriptFolder As String = context.ScriptFolder

                                ' A script folder that does not exist is blanked, so only an
                                ' existing folder becomes the default path.
                                If Not String.IsNullOrEmpty(scriptFolder) Then
                                    If System.IO.Directory.Exists(scriptFolder) Then
                                    Else
                                        scriptFolder = String.Empty
                                    End If
                                End If
                                If Not String.IsNullOrEmpty(scriptFolder) Then
                                    param2 = scriptFolder
                                End If
                            Else
                                ' param2 is either a filename or a path
                                Dim rooted As Boolean = False
                                Try
                                    ' Any exception from IsPathRooted, such as for invalid path
                                    ' characters, leaves rooted False and sends the name down the
                                    ' relative-path branch.
                                    If System.IO.Path.IsPathRooted(param2) Then
                                        rooted = True
                                    End If
                                Catch ex As Exception

                                End Try
                                If Not rooted Then
                                    ' A relative name is joined to the script folder only when
                                    ' that file exists; otherwise, or when no folder or an invalid
                                    ' name makes the join throw, it is passed on as given.
                                    Try
                                        If System.IO.File.Exists(System.IO.Path.Combine(context.ScriptFolder, param2)) Then
                                            param2 = System.IO.Path.Combine(context.ScriptFolder, param2)
                                        End If
                                    Catch ex As ArgumentException
                                    End Try
                                End If
                            End If
                            ' param2 may still be empty here, when no path was given and no usable
                            ' script folder exists.
                            newBoard = GoUtils.FindGoBoard(ele, rect, param2)
                            ' A Nothing board leaves result and resolved untouched.
                            If newBoard IsNot Nothing Then
                                accessor.result = GoBotType.Result(newBoard)
                                accessor.resolved = True
                                Return accessor.result
                            End If
                        Catch ex As ElementNotAvailableException
                        Catch ex As GoBoardUnavailableException
                        End Try
                    End If
                End If

                ' Reached when no board was found, an exception was caught, or the subject was not
                ' an automation element.
                Return accessor.result
            End Function
        End Class

    End Class
End Namespace
