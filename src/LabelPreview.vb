Imports System.IO
Imports System.Net

Public Class LabelPreview
    Private currentLabelName As String

    Public Sub New()
        ' Initialize form manually instead of using Designer
        InitializeForm()
    End Sub

    ''' <summary>
    ''' Every control is built here in code; the Designer's InitializeComponent is never called, so
    ''' the fields declared there are only assigned here.
    ''' </summary>
    Private Sub InitializeForm()
        ' This method replaces the Designer-generated InitializeComponent method

        ' Set the form properties
        Me.Text = "Label Preview"
        Me.Width = 500
        Me.Height = 650
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Add title label
        LabelTitle = New Label() With {
            .Text = "Label Preview",
            .Left = 10,
            .Top = 10,
            .Width = 460,
            .Height = 30,
            .Font = New Font("Arial", 12, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Me.Controls.Add(LabelTitle)

        ' Create the picture box to hold the image
        PicturePreview = New PictureBox() With {
            .Left = 50,
            .Top = 50,
            .Width = 400,
            .Height = 500,
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.White
        }
        Me.Controls.Add(PicturePreview)

        ButtonClose = New Button() With {.Text = "Close", .Left = 300, .Top = 570, .Width = 80, .Height = 30}
        Me.Controls.Add(ButtonClose)

        ButtonSave = New Button() With {.Text = "Save Image", .Left = 200, .Top = 570, .Width = 90, .Height = 30}
        Me.Controls.Add(ButtonSave)
    End Sub

    Public Sub ShowLabelPreview(zplCode As String, labelName As String)
        ' Show the label preview for the given ZPL code
        Try
            ' Kept for the Save button, which builds the default file name from it.
            currentLabelName = labelName
            LabelTitle.Text = "Preview: " & labelName

            ' Get the label image
            Dim imageBytes As Byte() = GetLabelPreview(zplCode)

            ' Load the image into the PictureBox
            Using ms As New MemoryStream(imageBytes)
                ' The same form can preview several labels, so the previous image is released
                ' before the new one replaces it.
                If PicturePreview.Image IsNot Nothing Then
                    PicturePreview.Image.Dispose()
                End If
                ' A copy, as an image read from a stream needs that stream open, and it closes here.
                Using loaded As Image = Image.FromStream(ms)
                    PicturePreview.Image = New Bitmap(loaded)
                End Using
            End Using

            ' Opens modally only after the image has loaded; any failure above goes to the message
            ' box instead, and the window never appears.
            Me.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("שגיאה ביצירת תצוגה מקדימה: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function GetLabelPreview(zplCode As String) As Byte()
        ' Use Labelary API to get a PNG preview of the ZPL code
        Dim url As String = "http://api.labelary.com/v1/printers/8dpmm/labels/4x6/0/"

        Using client As New WebClient()
            ' The ZPL goes as the raw UTF-8 request body.
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

            Try
                ' Send the ZPL code to the API and get the PNG image
                Return client.UploadData(url, "POST", System.Text.Encoding.UTF8.GetBytes(zplCode))
            Catch ex As WebException
                ' Only the message text carries over; the caller shows it with this prefix, which
                ' marks it as a service failure rather than an image decoding error.
                Throw New Exception("Labelary API Error: " & ex.Message)
            End Try
        End Using
    End Function

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        ' Save the label image to a file
        If PicturePreview.Image IsNot Nothing Then
            Try
                ' Directory to save the images
                Dim savePath As String = "C:\LabelFromJson"

                ' Create directory if it doesn't exist
                If Not Directory.Exists(savePath) Then
                    Directory.CreateDirectory(savePath)
                End If

                ' Create filename based on label name (remove invalid file name characters)
                Dim safeFileName As String = GetSafeFileName(currentLabelName)
                Dim fullPath As String = Path.Combine(savePath, safeFileName & ".png")

                ' Create a save file dialog for the user
                Using saveDialog As New SaveFileDialog()
                    saveDialog.Filter = "PNG Files|*.png|JPEG Files|*.jpg|All Files|*.*"
                    saveDialog.DefaultExt = "png"
                    saveDialog.FileName = safeFileName & ".png"
                    ' The folder is created above, so the dialog can open in it even on first use.
                    saveDialog.InitialDirectory = savePath

                    ' Show the dialog and save if user clicks OK
                    If saveDialog.ShowDialog() = DialogResult.OK Then
                        ' The format follows the name's extension, so a .jpg name gets JPEG data.
                        Dim isJpeg As Boolean = Path.GetExtension(saveDialog.FileName).ToLower() = ".jpg"
                        PicturePreview.Image.Save(saveDialog.FileName, If(isJpeg, Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
                        MessageBox.Show("התמונה נשמרה בהצלחה!" & vbCrLf & "נתיב: " & saveDialog.FileName, "נשמר", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End Using
            Catch ex As Exception
                MessageBox.Show("שגיאה בשמירת התמונה: " & ex.Message, "שגיאה", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            MessageBox.Show("אין תמונה לשמירה.", "אין תמונה", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Null or empty input gets a fixed default name. Otherwise each invalid character and each
    ''' space becomes an underscore, so "Box 1/2" becomes "Box_1_2".
    ''' </summary>
    Private Function GetSafeFileName(originalName As String) As String
        ' Remove invalid file name characters
        If String.IsNullOrEmpty(originalName) Then
            Return "תצוגת מדבקה"
        End If

        Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars()
        Dim safeName As String = originalName

        For Each invalidChar As Char In invalidChars
            safeName = safeName.Replace(CStr(invalidChar), "_")
        Next

        ' Also replace spaces with underscores
        safeName = safeName.Replace(" ", "_")

        ' Trim the string and ensure it's not empty after sanitization
        safeName = safeName.Trim()
        ' Reached when the name held only whitespace that the replacements leave in place, which
        ' Trim then removes.
        If String.IsNullOrEmpty(safeName) Then
            Return "label_preview"
        End If

        Return safeName
    End Function
End Class
