' Declares a private structure that groups native handles, an IntPtr and a bit-depth integer, and
' a GCHandle for one device context, paired as old and current values for bitmap, font, pen, brush
' and palette. It also defines an exception type whose constructors only forward their arguments
' to Exception.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Module modDC
#Region " --[ Properties ]------------------------------"
    Private Structure hDC_Handles
        Public hdc As IntPtr
        Public oldBMP As IntPtr
        Public currBMP As IntPtr
        Public currPtr As IntPtr
        Public currBPP As Integer
        Public oldFon As IntPtr
        Public currFON As IntPtr
        Public oldPEN As IntPtr
        Public currPEN As IntPtr
        Public oldBRU As IntPtr
        Public currBRU As IntPtr
        Public oldPal As IntPtr
        Public currPAL As IntPtr
        ''' <summary>
        ''' A GCHandle keeps its target object reachable until Free is called on it.
        ''' </summary>
        Public gcHand As GCHandle
    End Structure
#End Region

#Region " --[ Internal Functions ]----------------------"
#End Region
End Module

' --------------------------------------------------------------------------------
' <summary>
'		This class' purpose is to provide a custom exception.
' </summary>
' --------------------------------------------------------------------------------
Public Class modFileAPIException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
    ''' <summary>
    ''' The runtime's serialization machinery uses this constructor to rebuild the exception from
    ''' serialized data.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
