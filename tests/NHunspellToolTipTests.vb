Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Windows.Forms
Imports NHunspellToolTip
Imports Xunit

' One class, so that the tests that write beside the library run one after another.
Public Class NHunspellToolTipTests

    ''' <summary>
    ''' The folder of the library assembly, where the tests expect the SpellCheck dictionary folder;
    ''' the native library is looked for in the application base directory instead.
    ''' </summary>
    Shared ReadOnly libraryFolder As String = Path.GetDirectoryName(GetType(NHunspellToolTip.NHunspellToolTip).Assembly.Location)
    ''' <summary>
    ''' Reads the library's embedded resources, so the tests can compare each written file byte for
    ''' byte with its entry: en_US, en_US_dic and Hunspellx64.
    ''' </summary>
    Shared ReadOnly embedded As New ResourceManager("NHunspellToolTip.Resources", GetType(NHunspellToolTip.NHunspellToolTip).Assembly)

    ''' <summary>
    ''' Reaches the private field mySpellCheckControl by reflection, so the tests can drive the
    ''' checker without showing a tooltip; renaming that field breaks every test that uses this.
    ''' </summary>
    Private Shared Function SpellCheckOf(ByVal toolTip As NHunspellToolTip.NHunspellToolTip) As SpellCheckControl
        Return CType(GetType(NHunspellToolTip.NHunspellToolTip).GetField("mySpellCheckControl", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(toolTip), SpellCheckControl)
    End Function

    <Fact>
    Public Sub FirstUseWritesDictionaryAndNativeLibraryWithoutOverwriting()
        Dim spellCheckFolder As String = Path.Combine(libraryFolder, "SpellCheck")
        Dim nativeLibrary As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Hunspellx64.dll")
        ' Both are removed first so that the constructor below meets a first use; File.Delete does
        ' nothing when the file is absent. Only the x64 name is handled, so the test assumes a
        ' 64-bit process.
        If Directory.Exists(spellCheckFolder) Then Directory.Delete(spellCheckFolder, True)
        File.Delete(nativeLibrary)

        Using toolTip As New NHunspellToolTip.NHunspellToolTip()
            Assert.Equal(CType(embedded.GetObject("en_US"), Byte()), File.ReadAllBytes(Path.Combine(spellCheckFolder, "en_US.aff")))
            Assert.Equal(CType(embedded.GetObject("en_US_dic"), Byte()), File.ReadAllBytes(Path.Combine(spellCheckFolder, "en_US.dic")))
            Assert.Equal(CType(embedded.GetObject("Hunspellx64"), Byte()), File.ReadAllBytes(nativeLibrary))
            SpellCheckOf(toolTip).SetText("wrld")
            ' "wrld" is not in the stock dictionary, so it gives exactly one range.
            Assert.Single(SpellCheckOf(toolTip).GetSpellingErrorRanges())
        End Using

        ' A dictionary already there is kept, and it is the one the checker reads.
        File.AppendAllText(Path.Combine(spellCheckFolder, "en_US.dic"), "wrld" & vbLf)
        Using toolTip As New NHunspellToolTip.NHunspellToolTip()
            Assert.EndsWith("wrld" & vbLf, File.ReadAllText(Path.Combine(spellCheckFolder, "en_US.dic")))
            SpellCheckOf(toolTip).SetText("wrld")
            ' Empty only because the word appended above is now in the dictionary that was read,
            ' which shows the file was not rewritten from the resource.
            Assert.Empty(SpellCheckOf(toolTip).GetSpellingErrorRanges())
        End Using

        ' A native library that can't be written shows its message once and disables spell checking.
        ' The timer closes each message, and frees the path after a second one so a retry would end.
        File.Delete(nativeLibrary)
        ' A directory at the file's path makes writing the native library fail.
        Directory.CreateDirectory(nativeLibrary)
        Dim messages As Integer = 0
        ' A Windows Forms timer ticks only while messages are pumped, which the modal message box
        ' does while it is open.
        Using closer As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler closer.Tick, Sub()
                                        If Application.OpenForms.Count = 0 Then Return
                                        messages += 1
                                        Application.OpenForms(0).Close()
                                        ' Freeing the path after a second message lets a writer
                                        ' that retries succeed, so the test ends instead of
                                        ' hanging, and the count below then fails at 2.
                                        If messages = 2 Then Directory.Delete(nativeLibrary)
                                    End Sub
            Using toolTip As New NHunspellToolTip.NHunspellToolTip()
                SpellCheckOf(toolTip).SetText("wrld")
                Assert.Empty(SpellCheckOf(toolTip).GetSpellingErrorRanges())
            End Using
        End Using
        ' Exactly one message: the failure is reported once, and spell checking is then disabled.
        Assert.Equal(1, messages)
        Directory.Delete(nativeLibrary)
        Directory.Delete(spellCheckFolder, True)
    End Sub

    <Fact>
    Public Sub ToolboxIconLoads()
        Dim attribute As ToolboxBitmapAttribute = CType(System.Attribute.GetCustomAttribute(GetType(NHunspellToolTip.NHunspellToolTip), GetType(ToolboxBitmapAttribute)), ToolboxBitmapAttribute)
        Assert.NotNull(attribute.GetImage(GetType(NHunspellToolTip.NHunspellToolTip)))
    End Sub

    <Fact>
    Public Sub DrawUnderlinesOnlyTheMisspelledWordOnItsLine()
        Dim text As String = "hello" & vbLf & "good wrld"
        Using toolTip As New NHunspellToolTip.NHunspellToolTip(), font As New Font(FontFamily.GenericSansSerif, 12), canvas As New Bitmap(300, 100), graphics As Graphics = Graphics.FromImage(canvas)
            Dim e As New DrawToolTipEventArgs(graphics, Nothing, Nothing, New Rectangle(0, 0, 300, 100), text, Color.White, Color.Black, font)
            ' Calls the private Draw handler with the tooltip as sender, as the ToolTip Draw event
            ' would.
            GetType(NHunspellToolTip.NHunspellToolTip).GetMethod("NHunspellToolTip_Draw", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(toolTip, New Object() {toolTip, e})

            ' The bounds allow red only on the second line, from one line height down to two plus
            ' 2 pixels for an underline below the text, and across "wrld": its start is measured
            ' without padding, its end with the default padding, which leaves some slack.
            Dim lineHeight As Integer = TextRenderer.MeasureText("hello", font).Height
            Dim wordStart As Integer = TextRenderer.MeasureText("good ", font, Size.Empty, TextFormatFlags.NoPadding).Width
            Dim wordEnd As Integer = TextRenderer.MeasureText("good wrld", font).Width
            Dim redPixels As Integer = 0
            For x As Integer = 0 To canvas.Width - 1
                For y As Integer = 0 To canvas.Height - 1
                    Dim pixel As Color = canvas.GetPixel(x, y)
                    If pixel.R > 200 AndAlso pixel.G < 80 AndAlso pixel.B < 80 Then
                        redPixels += 1
                        Assert.InRange(x, wordStart, wordEnd)
                        Assert.InRange(y, lineHeight, 2 * lineHeight + 2)
                    End If
                Next
            Next
            ' Without this check, a drawing with no underline at all would pass the loop.
            Assert.True(redPixels > 0)
        End Using
    End Sub

    <Fact>
    Public Sub WordsAreSplitAtPunctuationLineBreaksAndDigits()
        Using toolTip As New NHunspellToolTip.NHunspellToolTip()
            ' Traced: "wrld" at 0 (4 letters, its trailing apostrophe is not followed by a
            ' letter), "good" is correct, "qzx'qzx" at 12 (7, the apostrophe between letters stays
            ' inside), and "qzx" at 21 (3, the digit splits it off).
            SpellCheckOf(toolTip).SetText("wrld',good" & vbCrLf & "qzx'qzx 9qzx.")
            Assert.Equal(New CharacterRange() {New CharacterRange(0, 4), New CharacterRange(12, 7), New CharacterRange(21, 3)}, SpellCheckOf(toolTip).GetSpellingErrorRanges())
        End Using

        ' Without a Hunspell object, no word is reported.
        Dim disabled As New SpellCheckControl(Nothing)
        disabled.SetText("wrld")
        Assert.Empty(disabled.GetSpellingErrorRanges())
    End Sub

End Class
