Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Captures a screen area as a bitmap and makes a quick fingerprint of its pixels.
''' </summary>
Public Module ScreenCapture
    ''' <summary>Capture a screen region to an in-memory Bitmap.</summary>
    Public Function CaptureRegion(region As Rectangle) As Bitmap
        Dim bmp As New Bitmap(region.Width, region.Height, PixelFormat.Format32bppArgb)
        Try
            Using g = Graphics.FromImage(bmp)
                g.CopyFromScreen(region.Left, region.Top, 0, 0, region.Size, CopyPixelOperation.SourceCopy)
            End Using
            Return bmp
        Catch
            ' The caller never receives the bitmap on failure, so it is disposed here before the
            ' original exception is rethrown.
            bmp.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fast pixel-level fingerprint (FNV-1a hash of raw bytes).
    ''' No OCR — just catches ANY screen change (camera pan, UI toggle, key press).
    ''' </summary>
    Public Function GetFingerprint(bmp As Bitmap) As Integer
        Dim fullRect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData = bmp.LockBits(fullRect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            ' Stride is negative for bottom-up bitmaps, and row padding bytes are included in the
            ' hash.
            Dim byteCount As Integer = Math.Abs(bmpData.Stride) * bmp.Height
            Dim bytes(byteCount - 1) As Byte
            Marshal.Copy(bmpData.Scan0, bytes, 0, byteCount)

            ' FNV-1a hash — fast, good distribution
            Dim hash As ULong = 2166136261UL  ' FNV offset basis
            For i = 0 To byteCount - 1
                ' The ULong multiply cannot overflow, and the mask keeps the 32-bit FNV result.
                hash = ((hash Xor bytes(i)) * 16777619UL) And &HFFFFFFFFUL
            Next
            ' Clearing the top bit keeps CInt from overflowing, so fingerprints are never
            ' negative.
            Return CInt(hash And &H7FFFFFFFUL)
        Finally
            bmp.UnlockBits(bmpData)
        End Try
    End Function

End Module
