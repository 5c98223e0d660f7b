Imports System.Threading
Imports System.Windows.Automation
Imports System.Windows.Forms
Imports cyrevan.script.go.utils
Imports cyrevan.settings

''' <summary>
''' Lets the user choose the Go program's window among the desktop's top-level windows, finds the
''' board in it and hands it back as Bot (DialogResult OK). The Go bot's settings are loaded when
''' the dialog opens and saved on OK.
''' </summary>
Public Class dlgGoBotConfig
    ''' <summary>How long the board may take to show again where the dialog covered it.</summary>
    Private Const FindTimeoutMs As Integer = 2000

    Private ReadOnly m_windows As New List(Of AutomationElement)
    Private m_bot As BoardInfo

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>The board found in the chosen window, once OK was pressed; else Nothing.</summary>
    Public ReadOnly Property Bot As BoardInfo
        Get
            Return m_bot
        End Get
    End Property

    Private Sub dlgGoBotConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        GoBotSettings.Instance.Load()
        For Each window As AutomationElement In AutomationElement.RootElement.FindAll(TreeScope.Children, Condition.TrueCondition)
            Try
                Dim info As AutomationElement.AutomationElementInformation = window.Current
                lstWindows.Items.Add(info.Name & "  [" & info.ClassName & "]")
                m_windows.Add(window)
            Catch ex As ElementNotAvailableException
                ' closed while listed
            End Try
        Next
        If lstWindows.Items.Count > 0 Then lstWindows.SelectedIndex = 0
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If lstWindows.SelectedIndex < 0 Then
            lblStatus.Text = "Choose a window first."
            Return
        End If
        Dim window As AutomationElement = m_windows(lstWindows.SelectedIndex)
        Try
            ' The window may still be repainting the part the dialog covered.
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do
                Try
                    m_bot = GoUtils.FindGoBoard_prototype(window)
                Catch ex As GoBoardUnavailableException
                    If watch.ElapsedMilliseconds > FindTimeoutMs Then Exit Do
                    Application.DoEvents()
                    Thread.Sleep(100)
                End Try
            Loop While m_bot Is Nothing
        Catch ex As ElementNotAvailableException
            lblStatus.Text = "That window is gone."
            Return
        End Try
        If m_bot Is Nothing Then
            lblStatus.Text = "No Go board found in that window."
            Return
        End If
        GoBotSettings.Instance.Save()
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Moves the dialog beside the chosen window if it covers it, so that the user sees the
    ''' window and its board can be read off the screen.
    ''' </summary>
    Private Sub lstWindows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstWindows.SelectedIndexChanged
        If lstWindows.SelectedIndex < 0 Then Return
        Try
            MoveOffWindow(m_windows(lstWindows.SelectedIndex))
        Catch ex As ElementNotAvailableException
            lblStatus.Text = "That window is gone."
        End Try
    End Sub

    Private Sub MoveOffWindow(window As AutomationElement)
        Dim r As System.Windows.Rect = window.Current.BoundingRectangle
        Dim target As New Rectangle(CInt(r.X), CInt(r.Y), CInt(r.Width), CInt(r.Height))
        If Not Bounds.IntersectsWith(target) Then Return
        Dim screen As Rectangle = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
        Dim places As Point() = {New Point(target.Right + 8, Top), New Point(target.Left - Width - 8, Top),
                                 New Point(Left, target.Bottom + 8), New Point(Left, target.Top - Height - 8)}
        For Each place As Point In places
            If screen.Contains(New Rectangle(place, Size)) Then
                StartPosition = FormStartPosition.Manual
                Location = place
                Return
            End If
        Next
    End Sub
End Class
