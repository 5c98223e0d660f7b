' Writes a text description of a detected Go board to a file. The single action reads the
' BoardInfo from the previous result and builds one tab-separated key/value line per property.
' These cover the window bounds, owning process, OS version, automation id and class when present,
' background color, the four dark/bright blue/green values and the detected grid lines. It then
' resolves the file path from the parameter through environment-variable and script meta-variable
' expansion, placing relative paths under the script's folder. The step resolves with the previous
' result unchanged whether or not anything was written.
Imports System.ComponentModel.Composition
Imports cyrevan.script.common
Imports cyrevan.script.go.utils

Imports System.Windows.Automation
Imports cyrevan.script.winapp
Imports System.Text
Imports System.IO
Imports System.Linq
Imports cyrevan.ocr
Imports System.Drawing
Imports cyrevan.utils

Namespace resolvers
	<Export(GetType(IElementResolver))>
    Public Class SaveBoardResolver
        Inherits AbstractGoElementResolver


        Protected Overrides Sub InitializeMetadata()
            ' Registered as TapProperty, matching the attributes set in the constructor.
            Dim action_params As New action_params(ResolverActionAttributes.TapProperty)
            Me._actions.Add(action_params)
        End Sub


        Public Sub New()
           Me.m_attributes =ResolverActionAttributes.TapProperty
        End Sub

		Public Class action_params
			Inherits ElementResolverAction

			Public Sub New(attributes As ResolverActionAttributes)
				MyBase.New("params", attributes, GoBotType.Id, GoBotType.Id)
			End Sub

			Public Overrides Function CanHandle(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As [Boolean]
				If accessor.Has1Params Then
					Return True
				End If
				Return False
			End Function

			Public Overrides Function Execute(resolver As IElementResolver, scope As Scope, context As ElementContext, accessor As ElementAccessor) As Object
                ' If the previous result is not a GoBot wrapping a BoardInfo, nothing is built or
                ' written, yet the step still resolves below.
                If (accessor.prev.result.TypeId = GoBotType.Id AndAlso TypeOf accessor.prev.result.Obj Is BoardInfo) Then
                    Dim bi As BoardInfo = DirectCast(accessor.prev.result.Obj, BoardInfo)

                    Dim sb As New StringBuilder

                    ' bounds
                    Dim aei As AutomationElement.AutomationElementInformation = bi.Element.Current
                    ' Example: a board at left 100, top 50, 400 wide and 400 high writes "bounds",
                    ' a tab, then "(100,50,400,400)".
                    Dim rect As System.Windows.Rect = aei.BoundingRectangle
                    sb.AppendLine("bounds" + vbTab + "(" & rect.Left & "," & rect.Top & "," & rect.Width & "," & rect.Height & ")")

                    ' process
                    sb.AppendLine("process" + vbTab + UIAUtils.ProcessNameFromProcessID(aei.ProcessId))

                    ' os
                    sb.AppendLine("os" + vbTab + Environment.OSVersion.VersionString)

                    ' The id and class lines are omitted when empty, so a reader of the file
                    ' cannot rely on them being present.
                    If Not String.IsNullOrEmpty(aei.AutomationId) Then
                        sb.AppendLine("id" & vbTab & aei.AutomationId)
                    End If

                    If Not String.IsNullOrEmpty(aei.ClassName) Then
                        sb.AppendLine("class" & vbTab & aei.ClassName)
                    End If

                    'backgroundcolor
                    Dim bc As Color = bi.BoardBackgroundColor
                    ' The color is written as (A,R,G,B) with alpha first, e.g. opaque pure red as
                    ' (255,255,0,0).
                    sb.AppendLine("backgroundcolor" + vbTab + "(" & bc.A & "," & bc.R & "," & bc.G & "," & bc.B & ")")

                    ' darkblue
                    sb.AppendLine("darkblue" + vbTab + "" & bi.DarkBlueValue)

                    ' darkgreen
                    sb.AppendLine("darkgreen" + vbTab + "" & bi.DarkGreenValue)

                    ' brightblue
                    sb.AppendLine("brightblue" + vbTab + "" & bi.BrightBlueValue)

                    ' brightgreen
                    sb.AppendLine("brightgreen" + vbTab + "" & bi.BrightGreenValue)

                    ' horilines
                    If bi.HoriLines.Count > 0 Then
                        ' Each segment is written as (A.X,A.Y,B.X,B.Y), and segments are joined by
                        ' semicolons with none after the last, e.g. "(0,0,100,0);(0,10,100,10)".
                        sb.Append("horilines" & vbTab)
                        ' The flag puts separators only between entries.
                        Dim first As Boolean = True
                        For Each hLine As Line In bi.HoriLines
                            If first Then
                                first = False
                            Else
                                sb.Append(";")
                            End If
                            sb.Append("(" & hLine.A.X & "," & hLine.A.Y & "," & hLine.B.X & "," & hLine.B.Y & ")")
                        Next
                        sb.AppendLine()
                    End If

                    ' vertlines
                    If bi.VertLines.Count > 0 Then
                        sb.Append("vertlines" & vbTab)
                        Dim first As Boolean = True
                        For Each vLine As Line In bi.VertLines
                            If first Then
                                first = False
                            Else
                                sb.Append(";")
                            End If
                            sb.Append("(" & vLine.A.X & "," & vLine.A.Y & "," & vLine.B.X & "," & vLine.B.Y & ")")
                        Next
                        sb.AppendLine()
                    End If

                    If accessor.Has1Params Then
                        'save to file
                        Dim fileParam As String = ScriptUtils.UndoubleQuotes(accessor.param1)
                        Dim encode As Encoding = Encoding.UTF8

                        ' Environment variables written as %NAME% are expanded first, then script
                        ' meta-variables in <%...%>. Text produced by a meta-variable is not
                        ' expanded again as an environment variable.
                        Dim s As String = ScriptUtils.ReplaceEnvVariables(fileParam, "%", "%")
                        s = ScriptUtils.ReplaceMetaVariables(scope, s, "<%", "%>")

                        If Not String.IsNullOrEmpty(s) Then
                            ' When test whether a path is drooted
                            ' Environment variables in paths are not expanded, 
                            ' and the path is normalized.
                            Dim isRooted As Boolean = False
                            ' An ArgumentException from IsPathRooted, as for a path with invalid
                            ' characters, is treated as a relative path rather than failing the
                            ' step.
                            Try
                                isRooted = Path.IsPathRooted(s)
                            Catch ex As ArgumentException
                                isRooted = False
                            End Try
                            If (Not isRooted) Then
                                ' relative path
                                Dim scriptFolder As String = context.ScriptNode.Value.ParentScript().ScriptFolder()
                                If Not String.IsNullOrEmpty(scriptFolder) Then
                                    s = Path.Combine(scriptFolder, s)
                                End If
                            End If
                            Dim fa As FileInfo = New FileInfo(s)
                            ' The directory is created only when the file does not yet exist and
                            ' its parent folder is missing, so a new file can go into a new
                            ' folder.
                            If (Not fa.Exists) Then
                                If Not fa.Directory.Exists Then
                                    fa.Directory.Create()
                                End If
                            End If
                            ' WriteAllText replaces any existing file of the same name, writing
                            ' UTF-8.
                            File.WriteAllText(s, sb.ToString(), encode)
                        End If
                    End If
                End If

                ' The previous GoBot result passes through unchanged so further board steps can
                ' follow.
                accessor.result = accessor.prev.result
                accessor.resolved = True

                Return accessor.result
            End Function
        End Class

        Public Shared ReadOnly Property Id As String
            Get
                Return "go.saveboard"
            End Get
        End Property

        Public Overrides ReadOnly Property TypeId As String
            Get
                Return Id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "SaveBoard"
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
                Return "saveboard"
            End Get
        End Property
    End Class


End Namespace
