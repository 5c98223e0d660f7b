' Saves a PNG screenshot of a detected Go board, optionally numbered with a sequence of moves, and
' records it in the script's storyboard. The single action forwards to _resolve_ByGo_Snapshot,
' which takes the BoardInfo from the previous result and hands it to __takeSnapshot. That method
' derives the file name and folder from the first parameter, shortens overlong paths and captures
' the board element through a new UIAResolver. It then draws move numbers when a second parameter
' is given, saves the image and, for names not given as full paths, adds a picture entry for the
' current script line.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Imports System.Windows.Automation
Imports cyrevan.script.winapp
Imports System.IO
Imports System.Linq
Imports cyrevan.ocr
Imports System.Drawing
Imports cyrevan.utils
Imports cyrevan.utils.ElementUtils
Imports cyrevan.storyboard

Namespace resolvers
    <Export(GetType(IElementResolver))>
    Public Class SnapshotResolver
        Inherits AbstractGoElementResolver

        Protected Overrides Sub InitializeMetadata()
            Dim action_noparam As New action_noparam(ResolverActionAttributes.Action)
            Me._actions.Add(action_noparam)

        End Sub

        Public Sub New()
            ' The constructor ORs Action into the attributes already present instead of replacing
            ' them as the other Go resolvers do.
            Me.m_attributes = Me.m_attributes Or ResolverActionAttributes.Action
        End Sub


        Public Class action_noparam
            Inherits ElementResolverAction

            Public Sub New(attributes As ResolverActionAttributes)
                MyBase.New("a0", attributes, GoBotType.Id, GoBotType.Id)
            End Sub

            Public Overrides Function CanHandle(ByVal resolver As IElementResolver, ByVal scope As Scope,
                                                ByVal context As ElementContext,
                                                ByVal accessor As ElementAccessor) As Boolean
                ' CanHandle accepts any parameter count; __takeSnapshot decides what each count
                ' means.
                Return True
            End Function


            Public Overrides Function Execute(ByVal resolver As IElementResolver, ByVal scope As Scope,
                                              ByVal context As ElementContext,
                                              ByVal accessor As ElementAccessor) As Object
                Return _resolve_ByGo_Snapshot(scope, context, accessor)
            End Function
        End Class

        Private Shared Function _resolve_ByGo_Snapshot(scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
            ' DirectCast throws InvalidCastException when the previous result does not hold a
            ' BoardInfo.
            Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)
            Return __takeSnapshot(bi, scope, context, accessor)
        End Function

        Private Shared Function __takeSnapshot(bi As BoardInfo, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
            Dim e As AutomationElement = bi.Element
            Dim filePath As String = ""
            Dim fileName As String = ""
            Dim useTimeStamp As Boolean = True

            ' A "*" keeps unique-name mode and cuts the name at the star, so "board*" becomes
            ' "board". A name without a star turns that mode off and is used as given. A bare "*"
            ' cuts to an empty name, which is then generated from the element.
            If Not accessor.Has0Params Then
                fileName = ScriptUtils.UndoubleQuotes(accessor.param1)
                If fileName.Contains("*") Then
                    fileName = fileName.Substring(0, fileName.IndexOf("*"))
                Else
                    useTimeStamp = False
                End If
            End If

            If String.IsNullOrEmpty(fileName) Then
                fileName = ElementUtils.GenerateElementName(e)
            End If

            ' The check ignores case, so "Board.PNG" keeps its extension and gets no second one.
            If Not fileName.ToLowerInvariant().EndsWith(".png") Then
                fileName += ".png"
            End If

            Dim isFullPath As Boolean = False
            Dim folder As String = String.Empty
            ' A name counts as a full path only if it is rooted and contains a drive separator. It
            ' is then split at the last backslash, e.g. "C:\shots\b.png" gives folder "C:\shots"
            ' and name "b.png".
            If Path.IsPathRooted(fileName) AndAlso fileName.Contains(":\") Then
                isFullPath = True
            End If
            If isFullPath Then
                folder = fileName.Substring(0, fileName.LastIndexOf("\"))
                fileName = fileName.Substring(fileName.LastIndexOf("\") + 1)
            Else
                Dim uiaFolder As String = String.Empty
                ' Otherwise the folder is the storyboard log folder joined with the script name.
                ' If either part is empty the folder stays empty, and Path.Combine leaves the bare
                ' name relative to the current directory.
                If (Not String.IsNullOrEmpty(scope.RootScope.ScriptLogStoryboardFolder)) AndAlso (Not String.IsNullOrEmpty(context.ScriptNode.Value.ParentScript().ScriptName())) Then
                    uiaFolder = Path.Combine(scope.RootScope.ScriptLogStoryboardFolder, context.ScriptNode.Value.ParentScript().ScriptName())
                End If
                folder = uiaFolder
            End If

            If useTimeStamp Then
                ' Only names in unique-name mode go through EnsureUniqueFileName; a name without
                ' "*" is used exactly as given.
                fileName = EnsureUniqueFileName(fileName, folder)
            End If
            filePath = Path.Combine(folder, fileName)


            If useTimeStamp Then
                'System.ArgumentException was unhandled
                'Message = "The specified path, file name, or both are too long. The fully qualified file name must be less than 260 characters, and the directory name must be less than 248 characters."
                If filePath.Length > 259 Then
                    ' Example: a 270-character path with an 80-character base name cuts the base
                    ' by 11 to 69, then by 10 more to 59 because it is still over 50.
                    Dim fn As String = Path.GetFileName(filePath)
                    Dim fn0 As String = Path.GetFileNameWithoutExtension(filePath)
                    Dim fn0x As String = Path.GetExtension(filePath)
                    Dim fd As String = filePath.Substring(0, filePath.Length - fn.Length - 1)
                    'truncate fn0
                    fn0 = fn0.Substring(0, Math.Max(0, fn0.Length - (filePath.Length - 259)))
                    If fn0.Length > 50 Then
                        fn0 = fn0.Substring(0, fn0.Length - 10)
                    End If
                    fn = fn0 + fn0x
                    ' The shortened name is passed through EnsureUniqueFileName again, since
                    ' cutting it can change which name is taken.
                    fn = EnsureUniqueFileName(fn, fd)
                    filePath = Path.Combine(fd, fn)
                End If
            End If

            ' The image is captured from the board's automation element; a Nothing bitmap skips
            ' saving below.
            Dim bmp As Bitmap = NewUIAResolver(scope, context).AutoElementSnapAnImage(e)

            If accessor.Has1Params Then
            ElseIf accessor.Has2Params Then
                ' Only the two-parameter form draws. The second parameter is a comma-separated
                ' move list, and each entry is numbered by its position starting at 1, e.g. the
                ' third move gets 3.
                Dim movesStr As String = Trim(ScriptUtils.UndoubleQuotes(accessor.param2)).Trim()
                If Not String.IsNullOrEmpty(movesStr) Then
                    Dim moves As String() = movesStr.Split(","c)
                    If moves.Length > 0 Then
                        For i As Integer = 0 To moves.Length - 1 Step 1
                            Dim move As String = moves(i)
                            ' Moves starting with BoardInfo.BlackMarker pass False as DrawNumber's
                            ' third argument, all others True.
                            If move.StartsWith(BoardInfo.BlackMarker) Then
                                GoBitmapUtils.DrawNumber(bmp, bi, False, BoardInfo.Str2MoveIndex(move), i + 1, False)
                            Else
                                GoBitmapUtils.DrawNumber(bmp, bi, True, BoardInfo.Str2MoveIndex(move), i + 1, False)
                            End If
                        Next
                    End If

                End If
            ElseIf accessor.Has3Params Then
            End If
            If Not bmp Is Nothing AndAlso Not String.IsNullOrEmpty(filePath) Then
                UIAUtils.SaveBitmap_png(bmp, filePath)

                'save to storyboard
                If File.Exists(filePath) Then
                    ' Only images saved under the storyboard folder are recorded; files at full
                    ' paths chosen by the script are saved but not added.
                    If (Not isFullPath) Then
                        Dim sr As New StoryboardItem()
                        sr.LineNumber = context.ScriptNode.Value.ScriptLineNumberInFile()
                        sr.Type = "picture"
                        sr.Url = Path.GetFileName(filePath)
                        ' The item refers to the image by file name only, relative to that folder,
                        ' together with the script line that took it.
                        StoryboardUtils.SaveScriptLineStoryboardItem(sr, folder)
                    End If
                End If
            End If
            ' The bitmap is disposed whether or not it was saved.
            If bmp IsNot Nothing Then bmp.Dispose()


            If (accessor.prev IsNot Nothing) Then
                accessor.result = accessor.prev.result
            End If
            accessor.resolved = True

            Return accessor.result
        End Function

		Protected Shared Function NewUIAResolver(scope As Scope, context As ElementContext) As UIAResolver

            Return New UIAResolver(scope, context)
        End Function

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.snapshot"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "SnapShot"
            End Get
        End Property

        Public Overrides ReadOnly Property ResultTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        Public Overrides ReadOnly Property SubjectTypeIds As String
            Get
                Return GoBotType.Id
            End Get
        End Property

        ''' <summary>
        ''' Unique key used by UI
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property ImageKeys As String
            Get
                Return "snapshot"
            End Get
        End Property
    End Class


End Namespace
