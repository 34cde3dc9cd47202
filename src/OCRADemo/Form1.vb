' Reads a bitmap from the clipboard, runs recoocra.dll recognition on it and shows each recognized
' line with its lowest character confidence. Button1_Click opens the clipboard, passes its DIB
' handle to a new OCRA session, walks the result lines, then ends the session and closes the
' clipboard.
Namespace OCRADemo
''' <summary>
''' The % suffix types every return value and argument as a 32-bit Integer, handles included.
''' </summary>
Public Class Clipbrd
    Declare Function EmptyClipboard% Lib "user32.dll" ()
    Declare Function GetClipboardData% Lib "user32.dll" (ByVal wFormat%)
    Declare Function SetClipboardData% Lib "user32.dll" (ByVal wFormat%, ByVal hMem%)
    Declare Function OpenClipboard% Lib "user32.dll" (ByVal hwnd%)
    Declare Function CloseClipboard% Lib "user32.dll" ()
End Class
End Namespace

Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim Session As Integer

        Dim result As Integer

        Dim hClipMemory As Integer

        Dim i, j, LineCount, CharCount As Integer

        Dim min_conf As Single

        Dim s As New System.Text.StringBuilder(256 * 256)

        Dim conf(255) As Single


        Dim roi(255) As WindowsApplication1.OCRADemo.OCRADemo.Rect

        If Clipboard.GetDataObject().GetDataPresent(DataFormats.Dib) = True Then

            OCRADemo.Clipbrd.OpenClipboard(0)
            ' Format 8 is the standard CF_DIB clipboard format; the clipboard owns the returned
            ' handle and it is valid only while the clipboard is open, so recognition runs before
            ' CloseClipboard.
            hClipMemory = OCRADemo.Clipbrd.GetClipboardData(8)

            result = OCRADemo.OCRADemo.OCRA_Init("demo", "demo", Session)

            result = OCRADemo.OCRADemo.OCRA_Read(Session, hClipMemory, 0)

            ' A failed read is reported but not fatal; the line queries below still run.
            If result <> OCRADemo.OCRADemo.OCRA_OK Then
                MsgBox("Error " & result)
            End If

            result = OCRADemo.OCRADemo.OCRA_ResultLinesCount(Session, LineCount)

            If LineCount > 0 Then

                For i = 0 To LineCount - 1

                    result = OCRADemo.OCRADemo.OCRA_ResultLineLength(Session, i, CharCount)

                    result = OCRADemo.OCRADemo.OCRA_ResultLineChars(Session, i, s)

                    ' Passing the first element ByRef gives the call the array's address, so conf
                    ' (and roi below) are filled in place.
                    result = OCRADemo.OCRADemo.OCRA_ResultLineConfidences(Session, i, conf(0))

                    result = OCRADemo.OCRADemo.OCRA_ResultLineRects(Session, i, roi(0))

                    ' Starting at 1 (100%) lets any lower value replace it; with confidences 0.9,
                    ' 0.75 and 0.98 the message shows 75%, and a line with no characters shows
                    ' 100%.
                    min_conf = 1

                    For j = 0 To CharCount - 1
                        If conf(j) < min_conf Then
                            min_conf = conf(j)
                        End If
                    Next

                    MsgBox("Codeline # " & CStr(i) & vbCr & _
                    "Recognized data: " & s.ToString() & vbCr & _
                    "Min confidence: " & min_conf * 100 & "%")


                Next

            Else
                MsgBox("No codelines recognized !")
            End If

            result = OCRADemo.OCRADemo.OCRA_Done(Session)

            OCRADemo.Clipbrd.CloseClipboard()
        Else
            MsgBox("No BMP in clipboard !")
        End If


    End Sub
End Class
