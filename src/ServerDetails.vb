Imports System.IO

''' <summary>
''' The settings dialog: one field per key of ServerDetail.txt; Save writes the file beside the
''' executable as Key=Value lines.
''' </summary>
Public Class ServerDetails
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets the order of the dialog rows and of the saved lines, and ReadServerDetail seeds its
    ''' dictionary from this same list.
    ''' </summary>
    Public Shared ReadOnly SettingKeys() As String = {"Server", "Database", "UserID", "Password", "Access", "Interval", "UserType", "FilePath", "GarrolinCode", "FtpUrl", "FtpUser", "FtpPassword"}

    Private mFields As New Dictionary(Of String, TextBox)
    Friend WithEvents btnSave As New Button With {.Text = "Save"}

    Public Sub New()
        Me.Text = "Server Details"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        ' Each key takes a 28-pixel row, e.g. 12 keys give 12*28+50 = 386 pixels, with the Save
        ' button placed below the last row.
        Me.ClientSize = New Size(360, SettingKeys.Length * 28 + 50)
        For i As Integer = 0 To SettingKeys.Length - 1
            Me.Controls.Add(New Label With {.Text = SettingKeys(i), .Location = New Point(12, 15 + i * 28), .AutoSize = True})
            mFields(SettingKeys(i)) = New TextBox With {.Name = "txt" & SettingKeys(i), .Location = New Point(120, 12 + i * 28), .Width = 225}
            Me.Controls.Add(mFields(SettingKeys(i)))
        Next
        ' These two keys are looked up by name, so renaming them in SettingKeys would make these
        ' lookups throw.
        mFields("Password").UseSystemPasswordChar = True
        mFields("FtpPassword").UseSystemPasswordChar = True
        btnSave.Location = New Point(270, SettingKeys.Length * 28 + 15)
        Me.Controls.Add(btnSave)
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' Rewrites the whole file in SettingKeys order with trimmed values. The constructor does
        ' not fill the boxes, so every key is written from what is in its box at save time.
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", SettingKeys.Select(Function(k) k & "=" & mFields(k).Text.Trim))
        Me.Close()
    End Sub

End Class
