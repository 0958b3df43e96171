' Paints a composited image straight onto the form through a native 32-bit DIB library that it
' reaches by handle. Each Paint event runs Draw1, which creates a 300x100 layer, loads two bitmap
' files, and draws text into the layer. It then recolours part of the background, blends the layer
' and the star onto it, and overwrites its first bytes with raw pixel writes. Finally it blits the
' result to the form's device context and frees every handle. No state outlives a call: all
' bitmaps and the DC are acquired and released inside Draw1.
Imports System.Runtime.InteropServices

Partial Public Class Form1

    ''' <summary>
    ''' Every native call below takes or returns an opaque bitmap handle from b32New or b32Load, and
    ''' each such handle is given back with b32Delete. Declare Auto lets the marshaller pick the
    ''' string character set and entry-point name variant for the platform.
    ''' </summary>
    Private Declare Auto Function b32Delete Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr) As Boolean
    Private Declare Auto Function b32GetWidth Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr) As Integer
    Private Declare Auto Function b32GetHeight Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr) As Integer
    Private Declare Auto Function b32GetBPP Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr) As Integer
    Private Declare Auto Function b32GetBits Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr) As IntPtr
    Private Declare Auto Function b32New Lib "32dib32stdcall.dll" (ByVal width As Integer, ByVal height As Integer) As IntPtr
    Private Declare Auto Function b32Load Lib "32dib32stdcall.dll" (ByVal filename As String, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As IntPtr
    Private Declare Auto Function b32Reload Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, ByRef filename As String, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Function b32Get32bppDIB Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As IntPtr
    Private Declare Auto Function b32Draw Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, Optional ByVal xSrc As Integer = 0, Optional ByVal ySrc As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Function b32DrawDC Lib "32dib32stdcall.dll" (ByVal hDC As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, Optional ByVal xSrc As Integer = 0, Optional ByVal ySrc As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Function b32DrawEx Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal widthDst As Integer, ByVal heightDst As Integer, ByVal hBmpSrc As IntPtr, Optional ByVal xSrc As Integer = 0, Optional ByVal ySrc As Integer = 0, Optional ByVal widthSrc As Integer = 0, Optional ByVal heightSrc As Integer = 0) As Boolean
    Private Declare Auto Function b32DrawKey Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal width As Integer, ByVal height As Integer, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Boolean
    Private Declare Auto Function b32DrawKeyDC Lib "32dib32stdcall.dll" (ByVal hDC As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal width As Integer, ByVal height As Integer, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Boolean
    Private Declare Auto Function b32DrawKeyEx Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal widthDst As Integer, ByVal heightDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal widthSrc As Integer, ByVal heightSrc As Integer, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Boolean
    Private Declare Auto Function b32DrawAlpha Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal width As Integer, ByVal height As Integer, ByVal alpha As Byte) As Boolean
    Private Declare Auto Function b32DrawAlphaDC Lib "32dib32stdcall.dll" (ByVal hDC As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal width As Integer, ByVal height As Integer, ByVal alpha As Byte) As Boolean
    Private Declare Auto Function b32DrawAlphaEx Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal widthDst As Integer, ByVal heightDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal widthSrc As Integer, ByVal heightSrc As Integer, ByVal alpha As Byte) As Boolean
    Private Declare Auto Function b32Draw32 Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, Optional ByVal xSrc As Integer = 0, Optional ByVal ySrc As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0, Optional ByVal alpha As Byte = 255) As Boolean
    Private Declare Auto Function b32DrawAddAlpha Lib "32dib32stdcall.dll" (ByVal hBmpDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal hBmpSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal width As Integer, ByVal height As Integer, ByVal alpha As Byte, Optional ByVal bMinus As Boolean = False) As Boolean
    Private Declare Auto Function b32DrawColor Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, ByVal alpha As Byte, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Function b32AddColor Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0, Optional ByVal bMinus As Boolean = False) As Boolean
    Private Declare Auto Function b32ChangeAlpha Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, ByVal alpha As Byte, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Function b32Monotone Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Function b32Hue Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, ByVal hue As Integer, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0) As Boolean
    Private Declare Auto Sub b32SetFont Lib "32dib32stdcall.dll" (ByVal strFontName As String, ByVal iWeight As Integer, ByVal iCharSet As Integer, ByVal iPitchAndFamily As Integer, ByVal iQuality As Integer, Optional ByVal bItalic As Byte = 0, Optional ByVal bUnderline As Byte = 0, Optional ByVal bStrikeOut As Byte = 0)
    Private Declare Auto Function b32DrawFont Lib "32dib32stdcall.dll" (ByVal hBmp As IntPtr, ByVal str As String, ByVal size As Integer, ByVal x As Integer, ByVal y As Integer, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Boolean
    Private Declare Auto Function b32DrawFontDC Lib "32dib32stdcall.dll" (ByVal hDC As IntPtr, ByRef str As String, ByVal size As Integer, ByVal x As Integer, ByVal y As Integer, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Boolean

    Private Sub Draw1()
        Dim g As Graphics
        Dim hBmpMem As IntPtr
        Dim hBmpTrgt As IntPtr
        Dim hBmpStar As IntPtr
        Dim hDC As IntPtr
        Dim w As Integer
        Dim h As Integer
        ' The HDC taken here stays locked until ReleaseHdc. That release must come before
        ' g.Dispose, so both stay at the very end of the method.
        g = Graphics.FromHwnd(Me.Handle)
        hDC = g.GetHdc
        ' The empty 300x100 layer is the canvas for the text. It is filled and written before
        ' being blended onto the background.
        hBmpMem = b32New(300, 100)
        Dim pBits As IntPtr
        Dim bitoffset As Integer
        Dim y As Double
        Dim x As Integer

        hBmpTrgt = b32Load("back.bmp")
        hBmpStar = b32Load("star.bmp")
        ' The background's size is used both as the source size for the layer blend and as the
        ' bounds of the raw pixel loop below.
        w = b32GetWidth(hBmpTrgt)
        h = b32GetHeight(hBmpTrgt)
        ' Argument order is alpha, red, green, blue. This fills the whole layer with white at
        ' alpha 128, so the text later sits on a half-transparent white panel.
        b32DrawColor(hBmpMem, 128, 255, 255, 255)
        ' This font setting is held by the library rather than passed per call, so it must run
        ' before b32DrawFont to affect the text.
        b32SetFont("ＭＳ Ｐ明朝", 500, 128, 0, 2)
        b32DrawFont(hBmpMem, "はろー", 80, 0, 0, 255, 255, 255)
        ' Hue 128 applies only to the rectangle at x 100, y 100, width 200, height 100. The rest
        ' of the background keeps its colours.
        b32Hue(hBmpTrgt, 128, 100, 100, 200, 100)
        ' The layer is blended at 50,50 with alpha 255. The source size passed is the background's
        ' w and h, not the layer's 300x100.
        b32Draw32(hBmpTrgt, 50, 50, hBmpMem, 0, 0, w, h, 255)
        ' Only the 200x200 region from the star's top-left corner is drawn, at alpha 128.
        b32Draw32(hBmpTrgt, 100, 150, hBmpStar, 0, 0, 200, 200, 128)

        ' The loop writes exactly 4 bytes per pixel and steps through memory with no row padding.
        ' That layout holds only for 32bpp, whose rows are always a multiple of 4 bytes, so other
        ' depths skip the direct writes.
        If b32GetBPP(hBmpTrgt) = 32 Then
            ' pBits points into the bitmap's own memory, so these writes change hBmpTrgt itself.
            ' They land after the blends above and overwrite whatever those produced there.
            pBits = b32GetBits(hBmpTrgt)
            bitoffset = 0
            ' In VB, / is floating-point division and the upper bound is inclusive, so the loop
            ' runs floor(h/10)+1 times. For h = 100 that is 11 passes, and for h = 105, 11 passes
            ' as well. With w = 640 it writes 11 × 640 × 4 = 28160 bytes.
            For y = 0 To h / 10
                For x = 0 To w - 1
                    ' Each pixel gets the bytes 0, 255, 0, 255 in turn. In the usual DIB order of
                    ' blue, green, red, alpha, that is opaque green.
                    Marshal.WriteByte(pBits, bitoffset, 0)
                    bitoffset += 1
                    Marshal.WriteByte(pBits, bitoffset, 255)
                    bitoffset += 1
                    Marshal.WriteByte(pBits, bitoffset, 0)
                    bitoffset += 1
                    Marshal.WriteByte(pBits, bitoffset, 255)
                    bitoffset += 1
                Next
            Next
        End If

        ' Calling this without the optional source arguments passes the library's zero defaults
        ' for the source rectangle.
        b32DrawDC(hDC, 0, 0, hBmpTrgt)
        ' All three handles are freed on every paint. Because Draw1 runs each time the form
        ' repaints, skipping any of these would leak one native bitmap per repaint.
        b32Delete(hBmpMem)
        b32Delete(hBmpTrgt)
        b32Delete(hBmpStar)
        g.ReleaseHdc(hDC)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The image is rebuilt from the files on every Paint event rather than cached, so each repaint
    ''' reloads both bitmaps.
    ''' </summary>
    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Draw1()

    End Sub

End Class
