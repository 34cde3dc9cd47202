' Stand-in for System.Windows.Forms.Clipboard, compiled into the program only where the OS is not
' Windows: Mono's own clipboard never reports DataFormats.Dib. This one asks the user32.dll
' stand-in (stubs/user32.c) for the clipboard's bitmap.
Public Class Clipboard
    Declare Function GlobalSize% Lib "user32.dll" (ByVal hMem%)
    Declare Function GlobalLock Lib "user32.dll" (ByVal hMem%) As IntPtr

    ' The DataObject holds the clipboard's DIB, as a stream of its bytes, when there is one.
    Public Shared Function GetDataObject() As IDataObject
        Dim data As New DataObject
        OCRADemo.Clipbrd.OpenClipboard(0)
        Dim hMem As Integer = OCRADemo.Clipbrd.GetClipboardData(8)
        If hMem <> 0 Then
            Dim dib(GlobalSize(hMem) - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(GlobalLock(hMem), dib, 0, dib.Length)
            data.SetData(DataFormats.Dib, New System.IO.MemoryStream(dib))
        End If
        OCRADemo.Clipbrd.CloseClipboard()
        Return data
    End Function
End Class
