''' <summary>
''' The editor dialog: edits the hex, unit or historical unit named by Initialize's mode. It lists
''' the object's public fields of simple types, each in a text box, and OK writes back those changed.
''' </summary>
Public Class Form3
    Inherits System.Windows.Forms.Form

    Private formref As Form1
    Private obj As Object
    Private fieldCounter As Integer = -1
    Private fieldList() As Reflection.FieldInfo = New Reflection.FieldInfo(-1) {}
    Private boxList() As TextBox = New TextBox(-1) {}
    Private startText() As String = New String(-1) {}

    Public Sub New(ByVal tformref As Form1)
        formref = tformref
    End Sub

    ''' <summary>Opens the dialog in mode (36 historical unit, 37 unit, 41, 47, 87 hex) for a (and b).
    ''' 47 and 87 show hex a,b of the selected map; 41 (order 43 on a hex) the hex just clicked.</summary>
    Public Sub Initialize(ByVal data As DataClass, ByVal mode As Integer, ByVal a As Integer, Optional ByVal b As Integer = -1, Optional ByVal tGame As GameClass = Nothing)
        Select Case mode
            Case 47, 87
                Dim map As Integer = If(IsNothing(tGame), 0, tGame.EditObj.MapSelected)
                obj = data.MapObj(map).HexObj(a, b)
                Text = "Hex " & a & "," & b
            Case 41
                obj = data.MapObj(tGame.EditObj.MapSelected).HexObj(tGame.SelectX, tGame.SelectY)
                Text = "Hex " & tGame.SelectX & "," & tGame.SelectY
            Case 37
                obj = data.UnitObj(a)
                Text = "Unit " & a
            Case 36
                obj = data.HistoricalUnitObj(a)
                Text = "Historical unit " & a
            Case Else
                Exit Sub
        End Select
        MakeControls()
        ShowDialog(formref)
        ' Under Mono the keys would stay with the closed dialog.
        formref.Focus()
    End Sub

    Private Sub MakeControls()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(440, 600)
        Dim list As New Panel With {.Location = New Point(0, 0), .Size = New Size(440, 556), .AutoScroll = True}
        For Each f As Reflection.FieldInfo In obj.GetType().GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If f.FieldType.IsPrimitive Or f.FieldType Is GetType(String) Then
                fieldCounter += 1
                ReDim Preserve fieldList(fieldCounter), boxList(fieldCounter), startText(fieldCounter)
                fieldList(fieldCounter) = f
                startText(fieldCounter) = CStr(f.GetValue(obj))
                list.Controls.Add(New Label With {.Text = f.Name, .Location = New Point(8, 11 + fieldCounter * 26), .Size = New Size(190, 20)})
                boxList(fieldCounter) = New TextBox With {.Text = startText(fieldCounter), .Location = New Point(200, 8 + fieldCounter * 26), .Size = New Size(210, 22)}
                list.Controls.Add(boxList(fieldCounter))
            End If
        Next
        Controls.Add(list)
        Dim ok As New Button With {.Text = "OK", .Location = New Point(250, 564), .Size = New Size(80, 28)}
        Dim cancel As New Button With {.Text = "Cancel", .Location = New Point(340, 564), .Size = New Size(80, 28), .DialogResult = DialogResult.Cancel}
        AddHandler ok.Click, AddressOf OkClick
        Controls.Add(ok)
        Controls.Add(cancel)
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    ''' <summary>Writes back the changed values; one that does not fit its field keeps the dialog open.</summary>
    Private Sub OkClick(ByVal sender As Object, ByVal e As EventArgs)
        For i As Integer = 0 To fieldCounter
            If boxList(i).Text <> startText(i) Then
                Try
                    fieldList(i).SetValue(obj, Convert.ChangeType(boxList(i).Text, fieldList(i).FieldType))
                    startText(i) = boxList(i).Text
                Catch ex As Exception
                    MsgBox("'" & boxList(i).Text & "' is no value for " & fieldList(i).Name & ".", MsgBoxStyle.OkOnly)
                    boxList(i).Focus()
                    Exit Sub
                End Try
            End If
        Next
        DialogResult = DialogResult.OK
    End Sub
End Class
