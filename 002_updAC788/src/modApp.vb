' Declares the native coredll BitBlt entry point and the SRCCOPY raster code, which the edit
' control uses to copy screen pixels under its caret.
Imports System.Runtime.InteropServices

Partial Module modApp


#Region "PAINT"
    Public Declare Function BitBlt Lib "coredll.dll" (ByVal hdcDest As IntPtr, ByVal xDest As Integer, _
            ByVal yDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, _
            ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As UInteger) As Boolean
    Public Const SRCCOPY As UInteger = &HCC0020
#End Region


End Module
