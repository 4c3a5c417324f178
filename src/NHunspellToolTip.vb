' Owner-draws a ToolTip so that words flagged by a SpellCheckControl get a red wavy underline
' under the tip text. The constructor builds the Hunspell speller through reflection from an
' assembly held in resources. Before that, it extracts en_US dictionary files beside the calling
' assembly and writes out any native DLL the constructor reports missing. On each Draw, the tip
' text goes to the spell checker and its error ranges are measured into pixel spans. DrawWave
' paints those spans onto a bitmap through the shared bufferGraphics field, so Draw must set that
' field before it calls DrawWave.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection


<ToolboxBitmap(GetType(NHunspellToolTip), "tooltipspellcheck.bmp")> _
Public Class NHunspellToolTip

    Inherits ToolTip
    ''' <summary>
    ''' Graphics over myBitmap that is valid only during a Draw call; DrawWave paints through it,
    ''' and Draw disposes it once the bitmap has been blitted.
    ''' </summary>
    Dim bufferGraphics As Graphics
    Dim myBitmap As Bitmap
    Dim mySpellCheckControl As SpellCheckControl

    Public Sub New()

        ' Without OwnerDraw the Draw event is not raised and no underline is drawn.
        Me.OwnerDraw = True

        ' FromAssembly returns Nothing when the speller cannot be built, and that value is passed
        ' on unchanged.
        mySpellCheckControl = New SpellCheckControl(FromAssembly())


    End Sub


    Private Shared Function FromAssembly() As Object


        ' Assembly.Load with a byte array loads the resource bytes as an in-memory assembly, so no
        ' NHunspell.dll file on disk is needed for this step.
        Dim assem As Assembly = Assembly.Load(My.Resources.NHunspell)

        Dim T As System.Type = assem.GetType("NHunspell.Hunspell")
        ' An upper bound of 1 gives two slots, matching the (String, String) constructor looked up
        ' next.
        Dim T_paramTypes(1) As System.Type
        T_paramTypes(0) = GetType(String)
        T_paramTypes(1) = GetType(String)
        Dim ConstructorInfoObj As System.Reflection.ConstructorInfo = T.GetConstructor(T_paramTypes)
        Dim Obj As Object = Nothing


        'create spellcheck directory
        Dim applicationPath As String
        applicationPath = System.IO.Path.GetDirectoryName( _
             System.Reflection.Assembly.GetCallingAssembly.Location)

        Dim myPathDic As String = applicationPath & "\SpellCheck\en_US.dic"
        Dim myPathAff As String = applicationPath & "\SpellCheck\en_US.aff"

        ' The folder is created and marked hidden only when it is missing; an existing folder is
        ' left as it is.
        If (System.IO.Directory.Exists(applicationPath & "\SpellCheck") = False) Then
            System.IO.Directory.CreateDirectory(applicationPath & "\SpellCheck")

            Dim di As New System.IO.DirectoryInfo(applicationPath & "\SpellCheck")
            di.Attributes = IO.FileAttributes.Hidden

        End If

        ' Each file is written only when absent, so an existing file is reused unchanged. A failed
        ' write only shows a message, and construction still goes on.
        If (System.IO.File.Exists(myPathAff) = False) Then
            Try
                IO.File.WriteAllBytes(myPathAff, My.Resources.en_US)
            Catch ex As Exception
                MessageBox.Show("Error writing en_US.aff file!" & vbCrLf & ex.Message)
            End Try

        End If

        If (System.IO.File.Exists(myPathDic) = False) Then
            Try
                IO.File.WriteAllBytes(myPathDic, My.Resources.en_US_dic)
            Catch ex As Exception
                MessageBox.Show("Error writing en_US.dic file!" & vbCrLf & ex.Message)
            End Try

        End If

        Dim myParameters(1) As Object

        ' The affix path goes first and the dictionary path second, filling the two String
        ' parameters in that order.
        myParameters(0) = myPathAff
        myParameters(1) = myPathDic


        ' Each attempt can fail on only one missing native DLL. Writing it and retrying lets the
        ' next missing one appear. A failed write, or any other outcome, leaves the loop.
        While True

            Try
                ' ConstructorInfo.Invoke wraps an exception thrown by the constructor in a
                ' TargetInvocationException, which is why the real cause is read from
                ' InnerException.
                Obj = ConstructorInfoObj.Invoke(myParameters)
            Catch ex As Exception
                If TypeOf ex.InnerException Is DllNotFoundException Then

                    Dim mypath As String
                    ' Takes the text after the 14-character marker "DLL not found:" as the full
                    ' path where the loader looked, so the file is written to that exact place.
                    mypath = Trim(Mid(ex.InnerException.Message, InStr(ex.InnerException.Message, "DLL not found:") + 14))

                    Dim fileName As String
                    fileName = System.IO.Path.GetFileName(mypath)

                    Select Case fileName
                        'write the x64 machine's native library
                        Case "Hunspellx64.dll"
                            Try
                                IO.File.WriteAllBytes(mypath, My.Resources.Hunspellx64)
                            Catch ex1 As Exception
                                MessageBox.Show("Error writing Hunspellx64.dll" & vbCrLf & ex1.Message)
                                Return Nothing
                            End Try
                            Continue While
                        Case "Hunspellx86.dll"
                            Try
                                IO.File.WriteAllBytes(mypath, My.Resources.Hunspellx86)
                            Catch ex1 As Exception
                                MessageBox.Show("Error writing Hunspellx86.dll" & vbCrLf & ex1.Message)
                                Return Nothing
                            End Try
                            Continue While
                        ' Unlike the two native cases, this branch has no Continue While, so after
                        ' the write it reaches Exit While with Obj still Nothing.
                        Case "NHunspell.dll"
                            Try
                                IO.File.WriteAllBytes(mypath, My.Resources.NHunspell)
                            Catch ex1 As Exception
                                MessageBox.Show("Error writing NHunspell.dll" & vbCrLf & ex1.Message)
                            End Try
                        Case Else
                            MessageBox.Show(ex.Message & ex.StackTrace)

                    End Select


                Else
                    ' Any failure other than a missing DLL gives up at once.
                    MessageBox.Show("SpellChecker cannot be created." & vbCrLf & "Spell checking will be disabled." & vbCrLf & vbCrLf & ex.Message & ex.StackTrace)
                    Return Nothing
                End If


            End Try

            ' Reached after a successful Invoke, or after the NHunspell.dll or Case Else branch.
            Exit While
        End While

        Return Obj

    End Function

    Private Sub NHunspellToolTip_Draw(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawToolTipEventArgs) Handles Me.Draw

        e.DrawBackground()

        mySpellCheckControl.SetText(e.ToolTipText)
        ' A new Bitmap defaults to 32-bit ARGB with transparent pixels, so when it is blitted only
        ' the drawn waves cover the background.
        myBitmap = New Bitmap(e.Bounds.Width, e.Bounds.Height)
        bufferGraphics = System.Drawing.Graphics.FromImage(myBitmap)
        Dim clipRegion As New Region(e.Bounds)
        bufferGraphics.Clip = clipRegion

        Dim myErrorRanges() As CharacterRange


        myErrorRanges = mySpellCheckControl.GetSpellingErrorRanges()

        Dim lineStart As Integer
        Dim lineToWordEnd As String
        Dim mySizeWordsInSingleLine As System.Drawing.SizeF
        Dim waveY As Integer
        Dim myStartOfLine As Point
        Dim myEndOfLine As Point
        Dim position As Integer
        Dim wordSize As System.Drawing.SizeF
        Dim widthToWordEnd As Integer

        ' For text "ab" & vbLf & "cd xy" with error "xy" (First 6, Length 2), the line starts at 4
        ' and lineToWordEnd is "cd xy", from the line start through the word.
        For Each wordRange As CharacterRange In myErrorRanges
            ' lineStart is 1-based for Mid, while wordRange.First is 0-based, so positions 1 to
            ' First cover only the characters before the word.
            lineStart = 1
            For position = 1 To wordRange.First
                If Mid(e.ToolTipText, position, 1) = vbLf Then
                    lineStart = position + 1
                End If
            Next
            lineToWordEnd = Mid(e.ToolTipText, lineStart, wordRange.First - lineStart + wordRange.Length + 1)
            mySizeWordsInSingleLine = System.Windows.Forms.TextRenderer.MeasureText(Microsoft.VisualBasic.Left(e.ToolTipText, wordRange.First + wordRange.Length), e.Font, e.Bounds.Size, Windows.Forms.TextFormatFlags.Default)
            ' The height of all text through the word's end, less 2, puts the wave just above the
            ' bottom of the word's line.
            waveY = CInt((mySizeWordsInSingleLine.Height) - 2)
            mySizeWordsInSingleLine = System.Windows.Forms.TextRenderer.MeasureText(lineToWordEnd, e.Font, e.Bounds.Size, Windows.Forms.TextFormatFlags.Default)
            widthToWordEnd = CInt(mySizeWordsInSingleLine.Width)

            myEndOfLine = New Point(widthToWordEnd, waveY)

            wordSize = System.Windows.Forms.TextRenderer.MeasureText(Mid(e.ToolTipText, wordRange.First + 1, wordRange.Length), e.Font, e.Bounds.Size, Windows.Forms.TextFormatFlags.Default)
            ' The word's left edge is its right edge minus its own measured width; the span is
            ' then narrowed by 2 pixels on the left and 4 on the right.
            myStartOfLine = New Point(CInt(widthToWordEnd - wordSize.Width), waveY)

            myStartOfLine.X = myStartOfLine.X + 2

            myEndOfLine.X = myEndOfLine.X - 4

            DrawWave(myStartOfLine, myEndOfLine)

        Next

        ' Blitting before DrawBorder and DrawText keeps the border and glyphs above the waves. The
        ' buffer objects are freed right away because every Draw makes a new set.
        e.Graphics.DrawImageUnscaled(myBitmap, 0, 0)
        clipRegion.Dispose()
        bufferGraphics.Dispose()
        myBitmap.Dispose()

        e.DrawBorder()

        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, e.ToolTipText, e.Font, e.Bounds, Color.Black, Windows.Forms.TextFormatFlags.Default)

    End Sub

    Private Sub DrawWave(ByVal StartOfLine As Point, _
           ByVal EndOfLine As Point)

        Dim myPointsWaveLine() As Point
        Dim pen As Pen = Pens.Red

        ' Spans of 4 pixels or less get a straight line. For StartOfLine.X 10 and EndOfLine.X 20,
        ' the loop runs x = 10, 14, 18 and yields (10,y) (12,y+2) (14,y) (16,y+2) (18,y) (20,y+2).
        If EndOfLine.X - StartOfLine.X > 4 Then
            Dim points As New ArrayList
            Dim x As Integer
            For x = StartOfLine.X To EndOfLine.X - 2 Step 4
                points.Add(New Point(x, StartOfLine.Y))
                points.Add(New Point(x + 2, StartOfLine.Y + 2))
            Next x
            myPointsWaveLine = CType(points.ToArray(GetType(Point)), Point())

            ' DrawLines joins consecutive points, turning the alternating high and low points into
            ' a zigzag.
            bufferGraphics.DrawLines(pen, myPointsWaveLine)
        Else
            bufferGraphics.DrawLine(pen, StartOfLine, EndOfLine)
        End If
    End Sub

End Class
