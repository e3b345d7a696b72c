''' <summary>One test a job of JOBS.md, through the main window as the program runs it.</summary>
Public Class JobTests

    <Fact>
    Public Sub Start_OpensMainWindowWithItsControlsAndFooter()
        ' The window is built the way the program's startup builds it, so these checks cover its
        ' default state: each button caption is visible, the printer address box is prefilled, and
        ' the list and ZPL box are empty.
        Using window = OpenMainWindow()
            Assert.Equal("מדבקות מקובץ JSON", window.Text)
            For Each caption In {"טען קובץ CSV", "טען קובץ JSON", "הדפס מדבקה/ות", "הצג מדבקה", "ברקוד רוחב"}
                Assert.True(Find(Of Button)(window, caption).Visible)
            Next
            Assert.Equal("192.168.1.201", Find(Of TextBox)(window).Text)
            Assert.Empty(Find(Of ListBox)(window).Items)
            Assert.Empty(Find(Of RichTextBox)(window).Text)
            ' Controls(1) of the first Panel is taken as the footer text that mentions the Ctrl
            ' shortcut, so this check depends on the order in which the panel's controls were
            ' added.
            Assert.Contains("CTRL", Find(Of Panel)(window).Controls(1).Text)
        End Using
    End Sub

    <Fact>
    Public Sub LoadJson_ListsOneLabelPerOrderDetail()
        ' OpenWithJson fills seen ByRef with the text of each message box answered during the
        ' load.
        Dim seen As List(Of String) = Nothing
        Using window = OpenWithJson(OrderJson, seen)
            ' OrderJson has two OrderDetail entries: " Roses " is shown trimmed, and U2 has no
            ' Product_Description, so its row shows the placeholder.
            Assert.Equal({"U1 - Roses", "U2 - (No Description)"}, Find(Of ListBox)(window).Items.Cast(Of String)())
            Assert.Equal("המדבקות נטענו בהצלחה!", seen.Last())
            ' The labels field holds one ZPL string per list row, in the same order as the rows.
            Dim label = PrivateField(Of List(Of String))(window, "labels")(0)
            Assert.Contains("^FO240,80^FDU1^FS", label)
            Assert.Contains("^FO160,190^FDRoses^FS", label)
            ' Length 60.6 is printed as 61, so the length is rounded to a whole number rather than
            ' cut off.
            Assert.Contains("^FO90,190^FD61^FS", label)
            ' The ticket comes from the top-level "ticket" key, not from the detail entry.
            Assert.Contains("^FO440,380^FDTicket: T-77^FS", label)
        End Using
    End Sub

    <Fact>
    Public Sub LoadCsv_WritesJsonAndListsOneLabelPerValidRow()
        Using window = OpenMainWindow()
            ' The CSV has a header, one valid row with a quoted comma in Desc, a blank line, a row
            ' of only three fields and an "End of run" line, and only the valid row may survive.
            Dim csv = "Code,Desc,Bin,Qty,Date1,Stock,Vendor,UM,PONum,LabelId,LineNum" & vbLf &
                      "C100,""Wax Flower, 4 Stems"",B7,9.00,2026-12-01,5.00,4411,EA ,PO9,L0001,1" & vbLf &
                      vbLf & "short,row,only" & vbLf & "End of run" & vbLf
            Dim seen = LoadFile(window, "טען קובץ CSV", "export.csv", csv)
            ' Single() fails if the conversion wrote no file or more than one.
            Dim written = IO.Directory.GetFiles("C:\JSON Files", "csvtoJson_*.json").Single()
            ' seen(0) is the file dialog's proposed name, so the load messages start at index 1,
            ' with the found-row count of 1 in both.
            Assert.StartsWith("CSV הומר בהצלחה ל-JSON!" & vbCrLf & "נמצאו 1 פריטים" & vbCrLf & "נשמר ב: ", seen(1))
            Assert.Equal("1 מדבקות נטענו בהצלחה מ-JSON!", seen(2))
            Assert.Contains("""PONum"": ""PO9""", IO.File.ReadAllText(written))
            ' Stock "5.00" is written as the JSON number 5, while PONum stays a string.
            Assert.Contains("""Stock"": 5,", IO.File.ReadAllText(written))
            Assert.Equal({"C100 - Wax Flower, 4 Stems"}, Find(Of ListBox)(window).Items.Cast(Of String)())
            ' Labels loaded from CSV go to labelscsv, a list apart from the JSON labels.
            Dim label = PrivateField(Of List(Of String))(window, "labelscsv").Single()
            Assert.Contains("^FO413,124^A0N,32,32^FD4411^FS", label)
            Assert.Contains("^FO8,350^A0N,41,41^FD9^FS", label)
            ' The UM value "EA " loses its trailing space, and Qty "9.00" appears above as 9.
            Assert.Contains("^FO215,400^A0N,41,41^FDUM: EA^FS", label)
        End Using
    End Sub

    <Fact>
    Public Sub SelectRow_ShowsItsZpl()
        Using window = OpenWithJson(OrderJson)
            ' Setting SelectedIndex raises the selection change that puts that row's ZPL in the
            ' RichTextBox; index 1 is U2.
            Find(Of ListBox)(window).SelectedIndex = 1
            Assert.Contains("^FO240,80^FDU2^FS", Find(Of RichTextBox)(window).Text)
        End Using
    End Sub

    <Fact>
    Public Sub Preview_ShowsTheRenderedLabel()
        Using window = OpenWithJson(OrderJson)
            Find(Of ListBox)(window).SelectedIndex = 0
            Dim shown As Size, title As String = Nothing
            ' Dialogs runs this action once the preview is the top window, reading the image size
            ' and title before closing the preview so the test can go on.
            Using New Dialogs(New Action(Of Form)(Sub(preview)
                                                      shown = PrivateField(Of PictureBox)(preview, "PicturePreview").Image.Size
                                                      title = PrivateField(Of Label)(preview, "LabelTitle").Text
                                                      preview.Close()
                                                  End Sub))
                Find(Of Button)(window, "הצג מדבקה").PerformClick()
            End Using
            Assert.Equal(New Size(812, 1218), shown)
            Assert.Equal("Preview: U1 - Roses", title)
        End Using
    End Sub

    <Fact>
    Public Sub SavePreview_WritesTheImageUnderTheLabelsName()
        Using window = OpenWithJson(OrderJson)
            Find(Of ListBox)(window).SelectedIndex = 0
            ' The answers are used in order: click Save Image, accept the save dialog's proposed
            ' name unchanged (the empty string), then close the preview.
            Dim clickSave As New Action(Of Form)(Sub(preview) Find(Of Button)(preview, "Save Image").PerformClick())
            Using answers As New Dialogs(clickSave, "", New Action(Of Form)(Sub(preview) preview.Close()))
                Find(Of Button)(window, "הצג מדבקה").PerformClick()
                ' The proposed name comes from the row text, with each space replaced by an
                ' underscore.
                Assert.Equal("U1_-_Roses.png", answers.Seen(0))
                ' The success message ends with the saved path after its "נתיב: " prefix, which is
                ' split off so the file can be reopened.
                Dim saved = answers.Seen(1).Split({"נתיב: "}, StringSplitOptions.None)(1)
                Assert.StartsWith("התמונה נשמרה בהצלחה!", answers.Seen(1))
                Assert.True(IO.Directory.Exists("C:\LabelFromJson"))
                Using image = Drawing.Image.FromFile(saved)
                    Assert.Equal(New Size(812, 1218), image.Size)
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Print_SendsTheSelectedLabelToThePrinter()
        Using printer As New PrinterPort(), window = OpenWithJson(OrderJson)
            Find(Of ListBox)(window).SelectedIndex = 1
            Using answers As New Dialogs()
                Find(Of Button)(window, "הדפס מדבקה/ות").PerformClick()
                Assert.Equal({"המדבקה נשלחה להדפסה."}, answers.Seen)
            End Using
            ' The job reaches the listener on another thread, so the message loop is pumped until
            ' it is recorded, for at most the default 20 seconds.
            PumpUntil(Function() printer.Jobs.Count = 1)
            ' The printer receives the UTF-8 bytes of the selected label's ZPL.
            Assert.Equal(Encoding.UTF8.GetBytes(PrivateField(Of List(Of String))(window, "labels")(1)), printer.Jobs.Single())
        End Using
    End Sub

    <Fact>
    Public Sub PrintAll_WithCtrl_SendsEveryLabel()
        Using printer As New PrinterPort(), window = OpenWithJson(OrderJson), answers As New Dialogs()
            ' Holding Ctrl during the click makes the print button send every label instead of the
            ' selected one.
            ClickWithCtrl(window, "הדפס מדבקה/ות")
            ' The confirmation shows up later, so the loop is pumped until a message box has been
            ' answered.
            PumpUntil(Function() answers.Seen.Count > 0)
            Assert.Equal({"כל המדבקות נשלחו להדפסה."}, answers.Seen)
            ' Each label arrives as its own connection, in list order.
            Assert.Equal(PrivateField(Of List(Of String))(window, "labels").Select(Function(zpl) Encoding.UTF8.GetBytes(zpl)), printer.Jobs)
            Dim progress = Find(Of ProgressBar)(window)
            ' The progress bar counts up to the two labels and is hidden once they are sent.
            Assert.Equal(2, progress.Value)
            Assert.False(progress.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub BarcodeWidth_SendsTheAskedCopies()
        ' The answer "3" goes to the input box that asks for the number of copies.
        Using printer As New PrinterPort(), window = OpenMainWindow(), answers As New Dialogs("3")
            Find(Of TextBox)(window).Text = "127.0.0.1"
            Find(Of Button)(window, "ברקוד רוחב").PerformClick()
            Dim zpl = Find(Of RichTextBox)(window).Text
            Assert.Contains("^FO60,80^BEN,160,Y,N", zpl)
            Assert.Equal({"נשלחו 3 עותקים להדפסה."}, answers.Seen)
            PumpUntil(Function() printer.Jobs.Count = 3)
            ' This label comes from the same generator class and is encoded as ASCII, unlike the
            ' UTF-8 order labels.
            Dim expected = Encoding.ASCII.GetBytes(New createLabelsFromFilesX32.LabelsFromJson.ZebraLabelExact().GenerateExactZpl())
            ' Each copy is a separate connection with the same bytes.
            Assert.Equal({expected, expected, expected}, printer.Jobs)
        End Using
    End Sub
End Class
