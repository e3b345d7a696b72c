''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub SplitCSVLine_SplitsOnCommasOutsideQuotesAndDropsTheQuotes()
        Using window = OpenMainWindow()
            ' In a,"12"" Pot, red", d, the comma inside quotes stays, the doubled quote inside
            ' quotes is dropped, " d" is trimmed to d, and the trailing comma adds an empty last
            ' field.
            Assert.Equal({"a", "12 Pot, red", "d", ""}, CallPrivate(window, "SplitCSVLine", "a,""12"""" Pot, red"", d,"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadCsv_FileWithNoValidRowWarnsAndLoadsNothing()
        Using window = OpenMainWindow()
            ' Neither the three-field row nor the upper-case END OF RUN line is valid, so no JSON
            ' folder is made and the list stays empty.
            Dim seen = LoadFile(window, "טען קובץ CSV", "export.csv", "Code,Desc" & vbLf & "C1,short,row" & vbLf & "END OF RUN")
            Assert.Equal("לא נמצאו שורות תקינות ב-CSV", seen.Last())
            Assert.False(IO.Directory.Exists("C:\JSON Files"))
            Assert.Empty(Find(Of ListBox)(window).Items)
        End Using
    End Sub

    <Fact>
    Public Sub LoadJson_MalformedFileKeepsTheLabelsAndNoOrderDetailWarns()
        Using window = OpenWithJson(OrderJson)
            Dim list = Find(Of ListBox)(window)
            ' A truncated file reports the load error, and the two rows loaded before remain.
            Assert.StartsWith("שגיאה בטעינת JSON: ", LoadFile(window, "טען קובץ JSON", "broken.json", "{""OrderDetail"": [").Last())
            Assert.Equal(2, list.Items.Count)
            ' A well-formed file without OrderDetail warns and clears the list.
            Assert.Equal("לא נמצאו פריטים ב־JSON.", LoadFile(window, "טען קובץ JSON", "empty.json", "{""ticket"": ""T-1""}").Last())
            Assert.Empty(list.Items)
        End Using
    End Sub

    <Theory>
    <InlineData("abc", "הכניסה אינה מספר תקין.")>
    <InlineData("1000", "יש להזין מספר בין 1 ל-999.")>
    <InlineData(Nothing, Nothing)>
    Public Sub BarcodeWidth_CopiesThatAreNoNumberOutOfRangeOrCancelledSendNothing(answer As String, message As String)
        ' An answer of Nothing clicks Cancel, which must show no message at all.
        Using printer As New PrinterPort(), window = OpenMainWindow(), answers As New Dialogs(answer)
            Find(Of TextBox)(window).Text = "127.0.0.1"
            Find(Of Button)(window, "ברקוד רוחב").PerformClick()
            Assert.Equal(If(message Is Nothing, {}, {message}), answers.Seen)
            ' The condition is never true, so the loop is pumped for one full second, giving any
            ' stray connection time to arrive before the check.
            PumpUntil(Function() False, 1)
            Assert.Empty(printer.Jobs)
        End Using
    End Sub

    <Fact>
    Public Sub NoSelection_PreviewAndPrintAskForOne_PrintAllWithNothingLoadedSaysSo()
        Using window = OpenMainWindow(), answers As New Dialogs()
            ' An address is set but nothing is loaded or selected, so each action must stop at its
            ' message before connecting.
            Find(Of TextBox)(window).Text = "127.0.0.1"
            Find(Of Button)(window, "הצג מדבקה").PerformClick()
            Find(Of Button)(window, "הדפס מדבקה/ות").PerformClick()
            ClickWithCtrl(window, "הדפס מדבקה/ות")
            Assert.Equal({"בחר מדבקה לתצוגה מקדימה.", "בחר מדבקה מהרשימה לפני ההדפסה.", "אין מדבקות להדפסה."}, answers.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub Print_RefusedConnectionShowsTheError()
        Using window = OpenWithJson(OrderJson), answers As New Dialogs()
            Find(Of ListBox)(window).SelectedIndex = 0
            Find(Of Button)(window, "הדפס מדבקה/ות").PerformClick()
            Assert.StartsWith("שגיאה בשליחה להדפסה: ", answers.Seen.Single())
        End Using
    End Sub

    <Fact>
    Public Sub Preview_FailedRenderCallShowsTheServiceError()
        ' The default proxy is saved here and restored in Finally, so later tests use the normal
        ' proxy.
        Dim proxy = Net.WebRequest.DefaultWebProxy
        ' Nothing listens on this port, so the call to the render service fails.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9")
        Try
            Using window = OpenWithJson(OrderJson), answers As New Dialogs()
                Find(Of ListBox)(window).SelectedIndex = 0
                Find(Of Button)(window, "הצג מדבקה").PerformClick()
                ' The render service's error text is shown after the preview error prefix.
                Assert.StartsWith("שגיאה ביצירת תצוגה מקדימה: Labelary API Error: ", answers.Seen.Single())
            End Using
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Theory>
    <InlineData("", "תצוגת מדבקה")>
    <InlineData("Box 1/2", "Box_1_2")>
    Public Sub GetSafeFileName_DefaultsAnEmptyNameAndReplacesInvalidCharactersAndSpaces(name As String, expected As String)
        ' LabelPreview is created on its own, without the main window.
        Using preview As New createLabelsFromFilesX32.LabelPreview()
            ' An empty name gets the default title, and in "Box 1/2" the space and the slash each
            ' become an underscore.
            Assert.Equal(expected, CallPrivate(preview, "GetSafeFileName", name))
        End Using
    End Sub
End Class
