Imports System.IO

''' <summary>
''' The interface state: selection, orders, popups, tooltips and the user's settings. The
''' settings named in SettingNames are read from and written to editobj.txt, one Name=Value a line.
''' </summary>
Public Class EditClass
    Public Delegate Sub AfterPopUpRefresh()

    Private Shared ReadOnly SettingNames() As String = {"ShowIntro", "IntroSoundOn", "SoundOn", "Volume", "Volume2", "PbemUserName", "PbemPassword", "PbemSerial"}

    ' Settings
    Public ShowIntro As Boolean = True
    Public IntroSoundOn As Boolean = True
    Public SoundOn As Boolean = True
    Public Volume As Integer = 100
    Public Volume2 As Integer = 100
    Public PbemUserName As String = ""
    Public PbemPassword As String = ""
    Public PbemSerial As String = ""

    ' Typed text, taken by the window that has focus on the next tick
    Public TextInputString As String = ""

    ' Popups
    Public PopupValue As Integer
    Public MyDelegate As AfterPopUpRefresh
    Public QuestionText As String = ""
    Public AnswerCount As Integer
    Public AnswerText() As String = New String(3) {"", "", "", ""}
    Public AnswerTextMouseOver() As String = New String(3) {"", "", "", ""}
    Public AnswerChosen As Integer

    ' Tooltips
    Public TipButton As Boolean
    Public TipTitle As String = ""
    Public TipText As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal path As String)
        If Not File.Exists(path) Then Exit Sub
        For Each line As String In File.ReadAllLines(path)
            Dim p As Integer = line.IndexOf("="c)
            If p < 1 Then Continue For
            Dim name As String = line.Substring(0, p)
            If Array.IndexOf(SettingNames, name) = -1 Then Continue For
            Dim f As Reflection.FieldInfo = GetType(EditClass).GetField(name)
            Try
                f.SetValue(Me, Convert.ChangeType(line.Substring(p + 1), f.FieldType, Globalization.CultureInfo.InvariantCulture))
            Catch ex As FormatException
            End Try
        Next
    End Sub

    Public Sub Save(ByVal path As String)
        Dim lines As New List(Of String)
        For Each name As String In SettingNames
            lines.Add(name & "=" & Convert.ToString(GetType(EditClass).GetField(name).GetValue(Me), Globalization.CultureInfo.InvariantCulture))
        Next
        File.WriteAllLines(path, lines)
    End Sub
End Class
