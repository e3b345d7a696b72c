' Builds ZPL label text from order data and sends it to a label printer, from a WinForms window
' used to load, preview and print. A JSON order file is deserialized into RootOrder, and each
' OrderDetail becomes one ZPL string in labels. A CSV file is first converted by
' ConvertCsvToJsonFixed into a timestamped JSON file on disk, then read back by LoadJsonFromCsv,
' whose rows become ZPL strings in labelscsv. The list box shows one line per label, JSON entries
' first and CSV entries after, so every handler maps a selected index into labels or, past
' labels.Count, into labelscsv. Printing writes raw ZPL to TCP port 9100, or to the Windows
' spooler through RawPrinterHelper, and a separate button prints a fixed EAN-13 label in a chosen
' number of copies.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Public Class LabelsFromJson
    Inherits Form

    ' ===== מחלקות =====
    Public Class OrderHeader
        Public Property Shipdate As String
        Public Property Shipper As String
    End Class

    ''' <summary>
    ''' Holds one carton, and each element of OrderDetail yields one label. Json.NET matches JSON
    ''' keys to these property names regardless of case, so a key such as awb still fills AWB, while
    ''' a missing numeric key leaves Length, Width or Height at 0.
    ''' </summary>
    Public Class OrderDetail
        Public Property UnitID As String
        Public Property UnitOfMeasure As String
        Public Property FarmName As String
        Public Property AWB As String
        Public Property Consignee As String
        Public Property Consignee_name As String
        Public Property Length As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Product_Description As String
        Public Property PO As String
    End Class

    Public Class RootOrder
        Public Property OrderHeader As OrderHeader
        ''' <summary>
        ''' Stays Nothing when the JSON has no OrderDetail key or sets it to null, and
        ''' ButtonLoadJson_Click then shows the empty warning instead of building labels.
        ''' </summary>
        Public Property OrderDetail As List(Of OrderDetail)
        ''' <summary>
        ''' Lower-case to match the key as it appears in the file; the same ticket text is printed
        ''' on every label of the order.
        ''' </summary>
        Public Property ticket As String
    End Class

    Public Class CsvWrapper
        Public Property CsvRows As List(Of CsvRow)
    End Class

    ''' <summary>
    ''' Row shape shared by both CSV parsers and by the intermediate JSON file:
    ''' ConvertCsvToJsonFixed serializes a List(Of CsvRow) and LoadJsonFromCsv deserializes it, so
    ''' these property names are the JSON keys, and renaming one stops files converted earlier from
    ''' filling it.
    ''' </summary>
    Public Class CsvRow
        Public Property Code As String
        Public Property Desc As String
        Public Property Bin As String
        ''' <summary>
        ''' Qty, Stock, Vendor and LineNum are integers, so a key missing from the converted JSON
        ''' reads back as 0.
        ''' </summary>
        Public Property Qty As Integer
        Public Property Date1 As String
        Public Property Stock As Integer
        Public Property Vendor As Integer
        Public Property UM As String
        Public Property PONum As String
        Public Property LabelId As String
        Public Property LineNum As Integer
    End Class

    ' ===== משתנים גלובליים =====
    Private order As RootOrder
    ''' <summary>
    ''' ZPL for each JSON detail, in list order; its index equals the list box index for the first
    ''' labels.Count entries.
    ''' </summary>
    Private labels As New List(Of String)
    ''' <summary>
    ''' Rows last read back from the converted JSON; replaced as a whole on each CSV load.
    ''' </summary>
    Private csvData As New List(Of CsvRow)
    ''' <summary>
    ''' ZPL for each CSV row; list box entry i maps here at index i - labels.Count.
    ''' </summary>
    Private labelscsv As New List(Of String)

    ' ===== כפתורים =====
    Private WithEvents ButtonLoadCsv As Button
    ''' <summary>
    ''' A plain click prints the selected label; with Ctrl held it prints every loaded label on a
    ''' background task.
    ''' </summary>
    Private WithEvents ButtonPrint As Button
    ''' <summary>
    ''' Prints the fixed ZebraLabelExact label, whatever is loaded.
    ''' </summary>
    Private WithEvents ButtonBarcodeWidth As Button

    ' ===== תיבות טקסט =====
    Private TxtPreview As RichTextBox
    ''' <summary>
    ''' Address for raw TCP printing; when it is blank the print handlers fall back to the built-in
    ''' default address.
    ''' </summary>
    Private TxtPrinterIp As TextBox
    Private LabelIp As Label
    ''' <summary>
    ''' Hidden until a bulk Ctrl print runs, which resets its Maximum to the number of labels.
    ''' </summary>
    Private ProgressBarPrint As ProgressBar

    ' ===== קונסטרקטור =====
    Public Sub New()

        ' הגדרות טופס
        Me.Text = "מדבקות מקובץ JSON"
        ' Fixed 900 by 900 size; SetupControls places every control at absolute pixel positions
        ' that assume this layout.
        Me.Width = 900
        Me.Height = 900
        Me.StartPosition = FormStartPosition.CenterScreen

        ' יצירת פקדים
        SetupControls()

    End Sub

    ' ========== יצירת פקדים ==========
    Private Sub SetupControls()

        ' כותרת
        Dim lblTitle As New Label With {
        .Text = "X32 - טופס יצירת מדבקות מקבצי CSV / JSON  - F.LC. ",
        .Left = 0,
        .Top = 0,
        .Width = Me.ClientSize.Width,
        .Height = 40,
        .Font = New Font("Arial", 16, FontStyle.Bold),
        .ForeColor = Color.White,
        .BackColor = Color.DarkGreen,
        .TextAlign = ContentAlignment.MiddleCenter
    }
        ' Its width is read from ClientSize once, here, and the label has no anchor, so it does
        ' not stretch when the form is resized.
        Me.Controls.Add(lblTitle)

        ' סרגל התקדמות להדפסת המדבקות
        ProgressBarPrint = New ProgressBar With {
            .Left = 10,
            .Top = 770,
            .Width = 860,
            .Height = 25,
            .Minimum = 0,
            .Maximum = 100,
            .Visible = False
        }
        Me.Controls.Add(ProgressBarPrint)

        ' כפתור טען JSON
        Me.ButtonLoadJson = New Button With {
        .Text = "טען קובץ JSON",
        .Left = 120,
        .Top = 50,
        .Width = 95
    }
        Me.Controls.Add(Me.ButtonLoadJson)

        ' כפתור טען CSV
        Me.ButtonLoadCsv = New Button With {
        .Text = "טען קובץ CSV",
        .Left = 10,
        .Top = 50,
        .Width = 105
    }
        ' Assigning it here hooks ButtonLoadCsv_Click.
        Me.Controls.Add(Me.ButtonLoadCsv)

        ' Label ל-IP
        LabelIp = New Label With {
        .Text = "IP למדפסת:(יש כבר ברירת מחדל)",
        .Left = 230,
        .Top = 55,
        .AutoSize = True
    }
        Me.Controls.Add(LabelIp)

        ' TextBox ל-IP
        TxtPrinterIp = New TextBox With {
            .Left = 410,
            .Top = 50,
            .Width = 150,
            .Text = "192.168.1.201"
        }
        ' The preset text is the address the print handlers use unless the user edits it.
        Me.Controls.Add(TxtPrinterIp)

        ' כפתור הדפס
        Me.ButtonPrint = New Button With {
            .Text = "הדפס מדבקה/ות",
            .Left = 580,
            .Top = 50,
            .Width = 120
        }
        Me.Controls.Add(Me.ButtonPrint)

        ' כפתור הצג ציורי
        Me.ButtonPreviewLabel = New Button With {
            .Text = "הצג מדבקה",
            .Left = 710,
            .Top = 50,
            .Width = 120
        }
        Me.Controls.Add(Me.ButtonPreviewLabel)

        ' כפתור ברקוד רוחב
        Me.ButtonBarcodeWidth = New Button With {
            .Text = "ברקוד רוחב",
            .Left = 700,
            .Top = 760,
            .Width = 120,
            .Height = 30,
            .BackColor = Color.LightBlue
        }
        Me.Controls.Add(Me.ButtonBarcodeWidth)

        ' List Box מדבקות
        LstLabels = New ListBox With {
            .Left = 10,
            .Top = 100,
            .Width = 420,
            .Height = 650
        }
        ' Item order here must stay in step with labels followed by labelscsv, because the
        ' selection, preview and print handlers all index those lists by SelectedIndex.
        Me.Controls.Add(LstLabels)

        ' Preview
        TxtPreview = New RichTextBox With {
            .Left = 450,
            .Top = 100,
            .Width = 420,
            .Height = 650,
            .Font = New Font("Consolas", 10)
        }
        ' A monospaced font keeps the raw ZPL lines aligned when a label is shown.
        Me.Controls.Add(TxtPreview)

    End Sub


    ' ========== טען JSON ==========
    Private Function LoadJson(path As String) As RootOrder
        ' Reads the whole file as UTF-8; a missing or unreadable file throws to
        ' ButtonLoadJson_Click, which shows the error.
        Dim json = IO.File.ReadAllText(path, Encoding.UTF8)

        ' Returns Nothing when the document is the JSON literal null, and throws on malformed
        ' JSON; both cases are handled by the caller.
        Return JsonConvert.DeserializeObject(Of RootOrder)(json)
    End Function

    ' ========== בניית מדבקה (JSON) ==========
    Private Function BuildLabel(detail As OrderDetail, header As OrderHeader, ticket As String) As String
        ' Builds one ZPL format: ^XA opens it and ^XZ closes it, each field is an ^FO x,y origin
        ' in dots, ^FD data and ^FS end, and ^CF0,n sets the default font height for the fields
        ' after it.
        Dim zpl As New StringBuilder()

        zpl.AppendLine("^XA")

        ' CF0 - Command Function to define the font size and style.
        zpl.AppendLine("^CF0,30")

        ' This height is the one in force for the heading field below.
        zpl.AppendLine("^CF0,40")
        zpl.AppendLine("^FO90,20^FDBloomfield Exports Co.^FS")

        ' Draws line
        zpl.AppendLine("^FO90,70^GB700,2,2^FS")

        zpl.AppendLine("^CF0,25")
        zpl.AppendLine("^FO90,85^FDCarton No.^FS")

        zpl.AppendLine("^CF0,35")
        ' Field values are concatenated straight into ^FD, so each prints exactly as stored, and a
        ' Nothing value prints an empty field.
        zpl.AppendLine("^FO240,80^FD" & detail.UnitID & "^FS")

        zpl.AppendLine("^CF0,25")
        zpl.AppendLine("^FO90,125^FDAWB: " & detail.AWB & "^FS")
        zpl.AppendLine("^FO440,125^FDCustomer: " & detail.Consignee & "^FS")

        zpl.AppendLine("^CF0,20")
        zpl.AppendLine("^FO90,165^FDLen^FS")
        zpl.AppendLine("^FO160,165^FDItem^FS")
        zpl.AppendLine("^FO390,165^FDQuantity^FS")

        ' Description (with NULL handled)
        Dim desc As String = If(String.IsNullOrEmpty(detail.Product_Description), "N/A", detail.Product_Description.Trim())

        zpl.AppendLine("^CF0,22")
        ' Format "0" rounds to a whole number, so a Length of 12.6 prints as 13 and 12.4 as 12.
        zpl.AppendLine("^FO90,190^FD" & detail.Length.ToString("0") & "^FS")
        zpl.AppendLine("^FO160,190^FD" & desc & "^FS")
        zpl.AppendLine("^FO390,190^FD" & detail.UnitOfMeasure & "^FS")

        ' Produce of Israel
        zpl.AppendLine("^CF0,18")
        zpl.AppendLine("^FO90,220^FDProduce Of Israel Class 1.^FS")

        ' Label's Barcode
        zpl.AppendLine("^BY2,3,80")
        ' ^BY2,3,80 sets module width 2 dots, ratio 3 and bar height 80 for this ^BC Code 128
        ' field; the asterisks around UnitID are encoded as ordinary data characters.
        zpl.AppendLine("^FO90,250^BC^FD*" & detail.UnitID & "*^FS")

        zpl.AppendLine("^CF0,20")
        zpl.AppendLine("^FO90,350^FDConsignee: " & detail.Consignee_name & "^FS")
        zpl.AppendLine("^FO440,350^FDGrower: " & detail.FarmName & "^FS")
        zpl.AppendLine("^FO90,380^FDPO: " & detail.PO & "^FS")
        ' ticket comes from the root object, so every carton in the order shows the same value.
        zpl.AppendLine("^FO440,380^FDTicket: " & ticket & "^FS")

        zpl.AppendLine("^XZ")

        Return zpl.ToString()
    End Function

    ' ========== בניית מדבקה (csv) ! ==========
    Private Function BuildLabelcsv(row As CsvRow) As String
        ' Builds one label per CsvRow from absolutely positioned fields, so only the text values
        ' change from row to row; each ^A0N,h,w selects font 0, normal rotation, with height and
        ' width in dots.
        Dim zpl As New StringBuilder()

        zpl.AppendLine("^XA")
        ' ^PW812 sets the print width and ^LL609 the label length, both in dots, and these bound
        ' where the fields below can print.
        zpl.AppendLine("^PW812")
        zpl.AppendLine("^LL609")

        ' Product ID label
        zpl.AppendLine("^FO15,48^A0N,24,24^FDProduct ID^FS")

        ' Product ID value - Code
        zpl.AppendLine("^FO14,76^A0N,90,77^FD" & row.Code & "^FS")

        ' Box around Vendor Part
        zpl.AppendLine("^FO370,49^GB395,110,2^FS")

        ' Vendor Part label
        zpl.AppendLine("^FO418,77^A0N,24,24^FDVend Part#^FS")

        ' Vendor Part value
        zpl.AppendLine("^FO413,124^A0N,32,32^FD" & row.Vendor & "^FS")

        ' Description (Desc)
        zpl.AppendLine("^FO6,181^A0N,28,28^FD" & row.Desc & "^FS")

        ' Vendor Name (Acme Corporation) - hardcoded
        zpl.AppendLine("^FO8,276^A0N,41,41^FDAcme Corporation^FS")

        ' Quantity
        zpl.AppendLine("^FO8,350^A0N,41,41^FD" & row.Qty & "^FS")

        ' PO Number
        zpl.AppendLine("^FO84,350^A0N,41,41^FDPO#: " & row.PONum & "^FS")

        ' Bin Location
        zpl.AppendLine("^FO8,400^A0N,41,41^FD" & row.Bin & "^FS")

        ' Unit of Measure (UM)
        zpl.AppendLine("^FO215,400^A0N,41,41^FDUM: " & row.UM & "^FS")

        ' Label ID text
        zpl.AppendLine("^FO58,442^A0N,24,24^FDLabel ID^FS")

        ' Barcode (Label ID)
        zpl.AppendLine("^FO60,467^BY3,2.0,101^BCN,,Y,N,N^FD" & row.LabelId & "^FS")

        ' Ends the format; in the barcode above, ^BCN,,Y,N,N prints the LabelId text as a readable
        ' line under the bars, and integer fields such as Vendor and Qty print as 0 when parsing
        ' defaulted them.
        zpl.AppendLine("^XZ")

        Return zpl.ToString()
    End Function


    ' ========== כפתור טעינת JSON ==========
    Private Sub ButtonLoadJson_Click(sender As Object, e As EventArgs) Handles ButtonLoadJson.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "JSON Files|*.json"

        ' Cancelling the dialog leaves the loaded lists and the list box unchanged.
        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                ' Loaded before anything is cleared, so a read or parse failure jumps to the Catch
                ' with the previous labels still shown.
                order = LoadJson(ofd.FileName)

                ' איפוס הרשימות
                labels.Clear()
                ' Both lists are cleared, so list indexes start at 0 in labels and no CSV entries
                ' follow them.
                labelscsv.Clear()
                LstLabels.Items.Clear()

                ' order is Nothing for a JSON null document, and OrderDetail is Nothing when the
                ' key is absent; either case takes the warning branch. An empty array passes this
                ' test, builds zero labels and still reports success.
                If order IsNot Nothing AndAlso order.OrderDetail IsNot Nothing Then
                    For Each detail In order.OrderDetail
                        Dim zpl = BuildLabel(detail, order.OrderHeader, order.ticket)
                        ' labels and the list box are appended in the same step, so index i in
                        ' both refers to the same detail.
                        labels.Add(zpl)
                        ' הוספת תיאור המוצר לרשימה
                        If String.IsNullOrEmpty(detail.Product_Description) Then
                            LstLabels.Items.Add(detail.UnitID & " - (No Description)")
                        Else
                            ' Trim here affects only the list text; BuildLabel trims the
                            ' description separately for the printed field.
                            LstLabels.Items.Add(detail.UnitID & " - " & detail.Product_Description.Trim())
                        End If
                    Next
                    MessageBox.Show("המדבקות נטענו בהצלחה!", "Done", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("לא נמצאו פריטים ב־JSON.", "Empty", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            Catch ex As Exception
                MessageBox.Show("שגיאה בטעינת JSON: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ' ========== תצוגה מקדימה מהצד ==========
    Private Sub LstLabels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstLabels.SelectedIndexChanged

        ' An index of -1 means no selection, which is also the state after Items.Clear.
        Dim i As Integer = Me.LstLabels.SelectedIndex
        If i >= 0 Then
            ' אם זה מ-JSON
            If i < labels.Count Then
                Me.TxtPreview.Text = labels(i)
                ' אם זה מ-CSV
            ElseIf i - labels.Count < labelscsv.Count Then
                ' For example, with 3 JSON labels and 5 CSV labels, index 4 shows labelscsv(1).
                Me.TxtPreview.Text = labelscsv(i - labels.Count)
            Else
                ' Reached only when the list box holds more items than both lists together.
                Me.TxtPreview.Clear()
            End If
        Else
            Me.TxtPreview.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Splits one line on commas that fall outside double quotes and trims each field. Quote
    ''' characters only toggle the state and are dropped, so a doubled quote inside a quoted field
    ''' vanishes. For example, a, "b,c" ,d gives a, b,c and d; an empty line gives one empty field,
    ''' and a trailing comma adds an empty last field.
    ''' </summary>
    Private Function SplitCSVLine(line As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder()
        Dim inQuotes As Boolean = False

        For Each ch As Char In line
            If ch = """"c Then
                inQuotes = Not inQuotes
            ElseIf ch = ","c AndAlso Not inQuotes Then
                result.Add(current.ToString().Trim())
                current.Clear()
            Else
                current.Append(ch)
            End If
        Next

        ' Adds the final field, which has no comma after it, so every line yields at least one
        ' element.
        result.Add(current.ToString().Trim())
        Return result
    End Function

    ' ========== פונקציה להמרת CSV ל-JSON נקי (עם דריסת קובץ) ==========
    Public Function ConvertCsvToJsonFixed(csvPath As String) As String
        ' Any error in reading, parsing or writing is caught below, shown to the user and turned
        ' into a Nothing return, so callers only need to check the result.
        Try
            ' קרא והמר CSV ל-List(Of CsvRow)
            Dim csvList As New List(Of CsvRow)

            ' The whole file is read into memory, and the loop starts at index 1, so the first
            ' line is treated as a header and never parsed.
            Dim lines() As String = File.ReadAllLines(csvPath, Encoding.UTF8)

            ' דלג על כותרת (שורה 0)
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()

                ' דלג על שורות ריקות או שורת סיום
                If String.IsNullOrEmpty(line) Then Continue For
                ' The line was already trimmed and is upper-cased here, so "end of run" in any
                ' casing, with or without surrounding spaces, is skipped.
                If line.ToUpper() = "END OF RUN" Then Continue For

                ' הפרד לפי פסיקים
                Dim parts As List(Of String) = SplitCSVLine(line)

                ' וודא שיש מספיק עמודות
                If parts.Count >= 11 Then
                    ' Lines with fewer than 11 fields are dropped without notice, and fields after
                    ' the eleventh are ignored.
                    Dim row As New CsvRow()

                    ' מילוי הנתונים לפי המיקומים הקבועים
                    row.Code = parts(0)
                    row.Desc = parts(1)
                    row.Bin = parts(2)

                    Dim qty As Integer = 0
                    ' Qty and Stock are read as CInt reads them, like LoadCsv, so "9.00" gives 9.
                    ' Text that is no number leaves 0 instead of dropping the row.
                    If IsNumeric(parts(3)) Then qty = CInt(parts(3))
                    ' CInt rounds halves to even, so 8.5 becomes 8 and 9.5 becomes 10. Numeric
                    ' text beyond the Integer range passes IsNumeric, but CInt then throws
                    ' OverflowException, which ends the whole conversion through the Catch.
                    row.Qty = qty

                    row.Date1 = parts(4)

                    Dim stock As Integer = 0
                    If IsNumeric(parts(5)) Then stock = CInt(parts(5))
                    row.Stock = stock

                    ' Vendor - המרה ל-Integer
                    Dim vendorInt As Integer = 0
                    ' Integer.TryParse accepts only whole numbers, so unlike Qty a value such as
                    ' 9.00 leaves 0 here; the Boolean result is not checked, so the row is kept
                    ' with Vendor 0.
                    Integer.TryParse(parts(6), vendorInt)
                    row.Vendor = vendorInt

                    row.UM = parts(7).Trim()
                    row.PONum = parts(8)
                    row.LabelId = parts(9)

                    Dim lineNum As Integer = 0
                    ' LineNum follows the Vendor rule: anything but a whole number gives 0.
                    Integer.TryParse(parts(10), lineNum)
                    row.LineNum = lineNum

                    csvList.Add(row)
                End If
            Next

            ' בדוק אם יש נתונים
            If csvList.Count = 0 Then
                ' The warning is shown here, so the caller receives Nothing and shows nothing
                ' further.
                MessageBox.Show("לא נמצאו שורות תקינות ב-CSV", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            ' המר List ל-JSON עם Newtonsoft.Json
            Dim jsonOutput As String = JsonConvert.SerializeObject(csvList, Formatting.Indented)

            ' יצירת נתיב לשמירה - תיקיית "JSON Files" בכונן C
            Dim jsonFolderPath As String = "C:\JSON Files"

            ' יצירת התיקייה אם לא קיימת
            If Not Directory.Exists(jsonFolderPath) Then
                ' CreateDirectory also creates any missing parent folders; an access-denied error
                ' lands in the Catch.
                Directory.CreateDirectory(jsonFolderPath)
            End If

            ' יצירת שם קובץ ייחודי עם חותמת זמן
            Dim fileName As String = "csvtoJson_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".json"
            ' The timestamp has one-second resolution, so two conversions within the same second
            ' produce the same path, and WriteAllText then overwrites the earlier file.
            Dim jsonPath As String = Path.Combine(jsonFolderPath, fileName)

            ' שמירה (עם דריסה אם קיים)
            File.WriteAllText(jsonPath, jsonOutput, Encoding.UTF8)

            MessageBox.Show("CSV הומר בהצלחה ל-JSON!" & vbCrLf &
                       "נמצאו " & csvList.Count & " פריטים" & vbCrLf &
                       "נשמר ב: " & jsonPath,
                       "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' The path is handed back to ButtonLoadCsv_Click, which rebuilds the rows from this
            ' file rather than from csvList.
            Return jsonPath

        Catch ex As Exception
            MessageBox.Show("שגיאה בהמרת CSV ל-JSON: " & ex.Message,
                   "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function
    ' ========== LoadJsonFromCsv ==========
    Private Sub LoadJsonFromCsv(jsonPath As String)
        Try
            Dim json = File.ReadAllText(jsonPath, Encoding.UTF8)

            json = json.Trim()
            ' Removes a leading U+FEFF byte order mark character if one survived decoding, so the
            ' parser sees the opening bracket first.
            json = json.TrimStart(ChrW(&HFEFF))  ' הסרת BOM

            ' טען ישירות לרשימה
            csvData = JsonConvert.DeserializeObject(Of List(Of CsvRow))(json)

            ' עדכן את labelscsv
            labels.Clear()
            ' The lists are cleared only after parsing succeeded, so a bad file keeps the previous
            ' labels; JSON labels are dropped too, so CSV entries start at list index 0.
            labelscsv.Clear()
            LstLabels.Items.Clear()

            ' Deserializing returns Nothing for a JSON null, and an empty array takes the same
            ' warning branch.
            If csvData IsNot Nothing AndAlso csvData.Count > 0 Then
                For Each row In csvData
                    Dim zpl = BuildLabelcsv(row)
                    labelscsv.Add(zpl)
                    ' Code and Desc form the list text; a Nothing Desc leaves the part after the
                    ' dash empty.
                    LstLabels.Items.Add(row.Code & " - " & row.Desc)
                Next
                MessageBox.Show(csvData.Count & " מדבקות נטענו בהצלחה מ-JSON!", "Done", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("לא נמצאו פריטים ב-JSON.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show("שגיאה בטעינת JSON: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ========== טעינת CSV מופרד ברווחים ==========
    Private Function LoadCsv(path As String) As List(Of CsvRow)
        ' Parser for space-separated lines: the first field is Code, the last nine are fixed
        ' columns, and every field in between is joined into the description, so a description may
        ' contain spaces.
        Dim result As New List(Of CsvRow)
        Dim lines() As String = File.ReadAllLines(path, Encoding.UTF8)

        ' Starts at 1 to skip the header line.
        For i As Integer = 1 To lines.Length - 1
            Dim line As String = lines(i).Trim()

            ' דלג על שורות ריקות או שורת סיום
            If String.IsNullOrEmpty(line) Then Continue For
            If line.ToUpper() = "END OF RUN" Then Continue For

            ' הפרד לפי רווחים - יש 16 עמודות בדרך כלל
            Dim parts() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

            ' וודא שיש מספיק עמודות (לפחות 11-16)
            If parts.Length >= 11 Then
                ' Example with 14 parts: Desc joins parts 1 to 4, Bin is part 5, Qty part 6, and
                ' so on up to LineNum at part 13; with exactly 11 parts the description is the
                ' single part 1.
                Dim row As New CsvRow()

                ' עמודות ראשונות - מערכת קבועה
                row.Code = parts(0)        ' Code

                ' Description - מתחיל מעמודה 1 ועד לפני 9 העמודות האחרונות
                Dim descParts As New List(Of String)
                ' Description יכלול הכל עד 9.00/9.00/0 ("4 Stems" וכו')
                ' נתחיל לאסוף Description מעמודה 1
                ' ונעצור לפני עמודת Bin
                For j As Integer = 1 To parts.Length - 10  ' 9 עמודות בסוף
                    descParts.Add(parts(j))
                Next
                ' Runs of spaces removed by RemoveEmptyEntries come back as single spaces.
                row.Desc = String.Join(" ", descParts.ToArray())

                ' 9 עמודות אחרונות - מערכת קבועה
                row.Bin = parts(parts.Length - 9)      ' Bin
                ' CInt throws on non-numeric text, and LoadCsv has no Catch, so one bad row ends
                ' the whole parse and the exception goes to the caller.
                row.Qty = CInt(parts(parts.Length - 8))       ' Qty
                row.Date1 = parts(parts.Length - 7)    ' Date1
                row.Stock = CInt(parts(parts.Length - 6))     ' Stock
                row.Vendor = CInt(parts(parts.Length - 5))    ' Vendor
                row.UM = parts(parts.Length - 4)       ' UM
                row.PONum = parts(parts.Length - 3)    ' PONum
                row.LabelId = parts(parts.Length - 2)  ' LabelId
                row.LineNum = CInt(parts(parts.Length - 1))   ' LineNum

                result.Add(row)
            End If
        Next

        Return result
    End Function

    ' ========== כפתור טעינת CSV ==========
    Private Sub ButtonLoadCsv_Click(sender As Object, e As EventArgs) Handles ButtonLoadCsv.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "CSV Files|*.csv|Text Files|*.txt|All Files|*.*"

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                ' המר CSV ל-JSON
                Dim jsonPath = ConvertCsvToJsonFixed(ofd.FileName)

                ' File.Exists also covers the file disappearing between being written and being
                ' read back.
                If Not String.IsNullOrEmpty(jsonPath) AndAlso File.Exists(jsonPath) Then
                    ' טען מה-JSON
                    LoadJsonFromCsv(jsonPath)
                End If

            Catch ex As Exception
                MessageBox.Show("שגיאה: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

    End Sub

    ' ========== פונקצייה הדפסה ב-IP ==========
    Private Sub PrintToZebraByIp(zplCommand As String, printerIp As String, Optional port As Integer = 9100)
        ' Opens a new connection for each call; Connect blocks the calling thread until it
        ' succeeds or fails, and a failure throws to the caller.
        Using client As New TcpClient()
            client.Connect(printerIp, port)
            Using stream As NetworkStream = client.GetStream()
                ' UTF-8 sends ASCII text byte for byte and turns any other character into a
                ' multi-byte sequence.
                Dim data As Byte() = Encoding.UTF8.GetBytes(zplCommand)
                ' Disposing the stream and the client closes the connection after the single
                ' write.
                stream.Write(data, 0, data.Length)
            End Using
        End Using
    End Sub

    ' ========== תצוגה מקדימה מהצד ==========
    Private Function GetLabelPreview(zplCode As String) As Byte()
        ' The URL path sets the rendering density, label size and label index for the remote
        ' rendering service, and the response body is returned as raw bytes.
        Dim labelaryApiUrl As String = "http://api.labelary.com/v1/printers/8dpmm/labels/4x6/0/"
        Using client As New WebClient()
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Try
                Return client.UploadData(labelaryApiUrl, "POST", Encoding.UTF8.GetBytes(zplCode))
            Catch ex As WebException
                ' The WebException is rewrapped in a plain Exception with a prefix, so a caller
                ' that catches WebException will not see it.
                Throw New Exception("Labelary API Error: " & ex.Message)
            End Try
        End Using
    End Function

    Private Sub ButtonPreviewLabel_Click(sender As Object, e As EventArgs) Handles ButtonPreviewLabel.Click
        Dim i As Integer = Me.LstLabels.SelectedIndex
        ' No selection gives -1.
        If i < 0 Then
            MessageBox.Show("בחר מדבקה לתצוגה מקדימה.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim zpl As String = ""
        ' The list text is passed along as the caption for the preview.
        Dim description As String = Me.LstLabels.Items(i).ToString()

        ' קבל את ה-ZPL המתאים מ-JSON או מ-CSV
        If i < labels.Count Then
            zpl = labels(i)
        ElseIf i < labels.Count + labelscsv.Count Then
            ' Same offset mapping as the selection handler: CSV labels follow the JSON ones.
            zpl = labelscsv(i - labels.Count)
        Else
            MessageBox.Show("שגיאה בבחירת המדבקה", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' צור והצג את ה-Preview Form
        Dim previewForm As New LabelPreview()
        previewForm.ShowLabelPreview(zpl, description)
    End Sub

    ' ========== תווית ברקוד רוחב =========
    Public Class ZebraLabelExact
        ''' <summary>
        ''' Builds a label from the constants below and reads no loaded data, so every call returns
        ''' the same ZPL.
        ''' </summary>
        Public Function GenerateExactZpl() As String
            Dim partName As String = "PC MKT Bunch Wax Flower 4 Stems"
            Dim lotNumber As String = "060383103514"
            Dim bin As String = "0"
            Dim um As String = "4"

            Dim zpl As New StringBuilder()

            zpl.AppendLine("^XA")
            zpl.AppendLine("^PW600") ' רוחב 3"
            zpl.AppendLine("^LL300") ' גובה 1.5"

            zpl.AppendLine("^CF0,28")
            zpl.AppendLine("^FO40,30^FD" & partName & "^FS")

            zpl.AppendLine("^BY4,3,160")
            ' ^BEN prints an EAN-13 barcode, normal rotation, 160 dots high, with the digits
            ' printed under it; ZPL takes 12 data digits and adds the check digit itself.
            zpl.AppendLine("^FO60,80^BEN,160,Y,N")
            ' The data sits on its own line, and ZPL ignores the line break between ^BE and ^FD.
            zpl.AppendLine("^FD" & lotNumber & "^FS")

            zpl.AppendLine("^CF0,28")
            zpl.AppendLine("^FO20,220^FD" & bin & "^FS")

            zpl.AppendLine("^CF0,28")
            zpl.AppendLine("^FO520,220^FD" & um & "^FS")

            zpl.AppendLine("^XZ")

            Return zpl.ToString()
        End Function

        ''' <summary>
        ''' Unlike PrintToZebraByIp, this encodes as ASCII, so any non-ASCII character is sent as a
        ''' question mark.
        ''' </summary>
        Public Sub SendToPrinter(ip As String, zpl As String, Optional port As Integer = 9100)
            Using client As New TcpClient()
                client.Connect(ip, port)
                Using stream As NetworkStream = client.GetStream()
                    Dim bytes As Byte() = Encoding.ASCII.GetBytes(zpl)
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            End Using
        End Sub
    End Class

    ' ========== הדפסה ישירה למדפסת מקומית ==========
    Partial Public Class RawPrinterHelper
        ''' <summary>
        ''' The ANSI entry point matches the LPStr strings in DOCINFOA.
        ''' </summary>
        <DllImport("winspool.Drv", EntryPoint:="OpenPrinterA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
        Public Shared Function OpenPrinter(pPrinterName As String, ByRef phPrinter As IntPtr, pDefault As IntPtr) As Boolean
        End Function

        <DllImport("winspool.Drv", EntryPoint:="ClosePrinter", SetLastError:=True)>
        Public Shared Function ClosePrinter(hPrinter As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Level 1 means pDocInfo is a DOC_INFO_1 structure, which DOCINFOA mirrors field for
        ''' field.
        ''' </summary>
        <DllImport("winspool.Drv", EntryPoint:="StartDocPrinter", SetLastError:=True)>
        Public Shared Function StartDocPrinter(hPrinter As IntPtr, level As Integer, ByRef pDocInfo As DOCINFOA) As Boolean
        End Function

        <DllImport("winspool.Drv", EntryPoint:="EndDocPrinter", SetLastError:=True)>
        Public Shared Function EndDocPrinter(hPrinter As IntPtr) As Boolean
        End Function

        <DllImport("winspool.Drv", EntryPoint:="StartPagePrinter", SetLastError:=True)>
        Public Shared Function StartPagePrinter(hPrinter As IntPtr) As Boolean
        End Function

        <DllImport("winspool.Drv", EntryPoint:="EndPagePrinter", SetLastError:=True)>
        Public Shared Function EndPagePrinter(hPrinter As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Writes dwCount bytes starting at pBytes, and dwWritten reports how many the spooler
        ''' accepted.
        ''' </summary>
        <DllImport("winspool.Drv", EntryPoint:="WritePrinter", SetLastError:=True)>
        Public Shared Function WritePrinter(hPrinter As IntPtr, pBytes As IntPtr, dwCount As Integer, ByRef dwWritten As Integer) As Boolean
        End Function

        ''' <summary>
        ''' Field order must match DOC_INFO_1 (document name, output file, data type); leaving
        ''' pOutputFile as Nothing sends the job to the printer rather than to a file.
        ''' </summary>
        Public Structure DOCINFOA
            <MarshalAs(UnmanagedType.LPStr)>
            Public pDocName As String
            <MarshalAs(UnmanagedType.LPStr)>
            Public pOutputFile As String
            <MarshalAs(UnmanagedType.LPStr)>
            Public pDataType As String
        End Structure

        ''' <summary>
        ''' Sends the string to the named printer as one RAW document, so the spooler passes the
        ''' ZPL to the printer unchanged. Returns False when a spooler call fails.
        ''' </summary>
        Public Shared Function SendStringToPrinter(printerName As String, text As String) As Boolean
            Dim hPrinter As IntPtr = IntPtr.Zero
            Dim docInfo As New DOCINFOA With {.pDocName = "ZPL Label", .pDataType = "RAW"}
            Dim written As Integer = 0
            Dim success As Boolean = False
            ' Allocated before the Try, so the Finally frees it even when a spooler call throws.
            Dim pBytes As IntPtr = Marshal.StringToCoTaskMemAnsi(text)
            Try
                ' Each End or Close call runs only when its matching Open or Start call succeeded,
                ' which keeps the spooler calls paired and nested in order.
                If OpenPrinter(printerName, hPrinter, IntPtr.Zero) Then
                    If StartDocPrinter(hPrinter, 1, docInfo) Then
                        If StartPagePrinter(hPrinter) Then
                            ' success reflects only WritePrinter, so a failed StartDoc or
                            ' StartPage leaves it False.
                            success = WritePrinter(hPrinter, pBytes, text.Length, written)
                            EndPagePrinter(hPrinter)
                        End If
                        EndDocPrinter(hPrinter)
                    End If
                    ClosePrinter(hPrinter)
                End If
            Finally
                Marshal.FreeCoTaskMem(pBytes)
            End Try
            Return success
        End Function
    End Class


    ' ========== כפתור ברקוד רוחב =========
    Private Sub ButtonBarcodeWidth_Click(sender As Object, e As EventArgs) Handles ButtonBarcodeWidth.Click
        ' The outer Try reports errors while building the label, and the inner one reports send
        ' errors separately.
        Try
            ' ← מיקומי!
            Dim labelGenerator As New ZebraLabelExact()
            ' The ZPL is built once and reused for every copy.
            Dim zpl As String = labelGenerator.GenerateExactZpl()

            TxtPreview.Text = zpl

            ' בקשה מהמשתמש על כמות עותקים
            Dim copiesStr As String = InputBox("כמה עותקים של המדבקה נדרש? (1-999)", "מספר עותקים", "1")
            ' InputBox returns an empty string on Cancel, so Cancel and a blank entry both stop
            ' without a message.
            If String.IsNullOrWhiteSpace(copiesStr) Then Return

            Dim copies As Integer
            If Not Integer.TryParse(copiesStr.Trim(), copies) Then
                MessageBox.Show("הכניסה אינה מספר תקין.", "שגיאה", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            If copies < 1 OrElse copies > 999 Then
                MessageBox.Show("יש להזין מספר בין 1 ל-999.", "שגיאה", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' שליחה למדפסת
            Dim ip As String = If(String.IsNullOrWhiteSpace(TxtPrinterIp.Text), "192.168.1.201", TxtPrinterIp.Text.Trim())

            Try
                If Not String.IsNullOrEmpty(ip) Then
                    For i As Integer = 1 To copies
                        ' Each copy opens its own TCP connection, and the loop runs on the UI
                        ' thread, so 50 copies with 100 ms pauses hold the window for at least 5
                        ' seconds.
                        labelGenerator.SendToPrinter(ip, zpl, 9100)
                        System.Threading.Thread.Sleep(100)
                    Next
                Else
                    Dim printerName As String = "Zebra ZDesigner GK420d"
                    For i As Integer = 1 To copies
                        RawPrinterHelper.SendStringToPrinter(printerName, zpl)
                        System.Threading.Thread.Sleep(100)
                    Next
                End If

                ' Reached only when every copy was sent without an exception; a failure partway
                ' through leaves the earlier copies already printed.
                MessageBox.Show($"נשלחו {copies} עותקים להדפסה.", "הודעה", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("שגיאה בשליחה למדפסת: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        Catch ex As Exception
            MessageBox.Show("שגיאה ביצירת התווית: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ========== כפתור הדפס ==========
    Private Sub ButtonPrint_Click(sender As Object, e As EventArgs) Handles ButtonPrint.Click
        Dim i As Integer = Me.LstLabels.SelectedIndex

        ' אם המשתמש לחץ CTRL - הדפס את כל המדבקות
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            ' Same fallback to the default address as the single-label path.
            Dim bulkPrinterIp As String = If(TxtPrinterIp.Text.Trim() = "", "192.168.1.201", TxtPrinterIp.Text.Trim())

            ' צור רשימה מאוחדת של כל המדבקות
            Dim allLabels As New List(Of String)
            ' A new snapshot list, so loading another file while printing does not change what
            ' this run prints.
            allLabels.AddRange(labels)
            allLabels.AddRange(labelscsv)

            If allLabels.Count = 0 Then
                MessageBox.Show("אין מדבקות להדפסה.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' הגדר פרוגרס בר
            ProgressBarPrint.Invoke(Sub()
                                        ' Invoke from the UI thread runs this setup at once, so
                                        ' Maximum equals the label count before the background
                                        ' loop starts.
                                        ProgressBarPrint.Visible = True
                                        ProgressBarPrint.Minimum = 0
                                        ProgressBarPrint.Maximum = allLabels.Count
                                        ProgressBarPrint.Value = 0
                                    End Sub)

            ' הדפס ברקע
            Task.Run(Sub()
                         Try
                             For index As Integer = 0 To allLabels.Count - 1
                                 Dim singleLabel As String = allLabels(index)

                                 ' שליחה למדפסת
                                 If Not String.IsNullOrEmpty(bulkPrinterIp) Then
                                     ' The blocking Connect and the 200 ms pause run on a pool
                                     ' thread, so the window stays responsive; labels go out one
                                     ' at a time in list order.
                                     PrintToZebraByIp(singleLabel, bulkPrinterIp, 9100)
                                     Threading.Thread.Sleep(200)
                                 Else
                                     RawPrinterHelper.SendStringToPrinter("Zebra ZDesigner GK420d", singleLabel)
                                 End If

                                 ' עדכן פרוגרס בר
                                 ProgressBarPrint.Invoke(Sub()
                                                             ' Invoke runs the update on the UI thread and waits
                                                             ' for it, so the bar never runs ahead of the labels
                                                             ' sent; index + 1 counts finished labels and reaches
                                                             ' Maximum after the last one.
                                                             ProgressBarPrint.Value = index + 1
                                                             ProgressBarPrint.Refresh()
                                                         End Sub)
                             Next

                             ' סיום
                             ProgressBarPrint.Invoke(Sub()
                                                         ProgressBarPrint.Visible = False
                                                     End Sub)

                             Me.Invoke(Sub()
                                           MessageBox.Show("כל המדבקות נשלחו להדפסה.", "Printed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                       End Sub)
                         Catch ex As Exception
                             ' The first failure stops the loop, so labels after it are not sent,
                             ' while those before it were.
                             ProgressBarPrint.Invoke(Sub()
                                                         ProgressBarPrint.Visible = False
                                                     End Sub)

                             Me.Invoke(Sub()
                                           MessageBox.Show("שגיאה בשליחה להדפסה: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                       End Sub)
                         End Try
                     End Sub)

            ' Returns at once; completion and errors are reported later from the background task.
            Return
        End If

        ' הדפס מדבקה בודדת
        If i < 0 OrElse i >= labels.Count + labelscsv.Count Then
            ' Covers both no selection (-1) and an index past both lists.
            MessageBox.Show("בחר מדבקה מהרשימה לפני ההדפסה.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim zpl As String = ""

        ' Same mapping as the selection handler: JSON labels first, then CSV labels offset by
        ' labels.Count.
        If i < labels.Count Then
            zpl = labels(i)
        ElseIf i - labels.Count < labelscsv.Count Then
            zpl = labelscsv(i - labels.Count)
        Else
            MessageBox.Show("שגיאה בבחירת מדבקה.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim printerIp As String = If(TxtPrinterIp.Text.Trim() = "", "192.168.1.201", TxtPrinterIp.Text.Trim())
        Try
            If Not String.IsNullOrEmpty(printerIp) Then
                ' Runs on the UI thread, so the window freezes until Connect and the write finish.
                PrintToZebraByIp(zpl, printerIp)
            Else
                Dim printerName As String = "Zebra ZDesigner GK420d"
                RawPrinterHelper.SendStringToPrinter(printerName, zpl)
            End If
            MessageBox.Show("המדבקה נשלחה להדפסה.", "Printed", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("שגיאה בשליחה להדפסה: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ========== טעינת הטופס ==========
    Private Sub LabelsFromJson_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' ===== Footer =====
        Dim footerPanel As New Panel With {
    .Height = 100,
    .Dock = DockStyle.Bottom,
    .BackColor = Color.WhiteSmoke
}

        Dim lblFooter As New Label With {
    .Text = "© כל הזכויות שמורות לQuaririo Systems" & Environment.NewLine & "דנה לוי – info@quaririo.example",
    .AutoSize = False,
    .Width = 400,
    .Height = 40,
    .TextAlign = ContentAlignment.MiddleLeft,
    .Font = New Font("Segoe UI", 9, FontStyle.Regular),
    .ForeColor = Color.DimGray,
    .Left = 10,
    .Top = 5,
    .Anchor = AnchorStyles.Top Or AnchorStyles.Left
}

        ' Tells the user that Ctrl together with the print button sends every label, matching the
        ' ModifierKeys check in ButtonPrint_Click.
        Dim lblExtra As New Label With {
    .Text = "על מנת שכל המדבקות יודפסו כולן יחד, יש ללחוץ על הכפתור CTRL יחד עם הכפתור הדפס מדבקות",
    .AutoSize = False,
    .Width = 300,
    .Height = 40,
    .TextAlign = ContentAlignment.MiddleLeft,
    .Font = New Font("Segoe UI", 9, FontStyle.Bold),
    .ForeColor = Color.Black,
    .Left = 10,
    .Top = 45,
    .Anchor = AnchorStyles.Top Or AnchorStyles.Left
}

        footerPanel.Controls.Add(lblFooter)
        footerPanel.Controls.Add(lblExtra)
        ' Added in Load, after the constructor has placed every other control; docking keeps the
        ' panel at the bottom edge across the full client width when the form is resized.
        Me.Controls.Add(footerPanel)

        ' ===== סוף Footer =====

    End Sub


End Class
