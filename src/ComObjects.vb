Imports System.Runtime.InteropServices

''' <summary>
''' Releases what Excel handed out. Only COM objects hold a reference to release; anything else
''' is left to the garbage collector, as Marshal.ReleaseComObject refuses it.
''' </summary>
Module ComObjects

    Public Sub ReleaseComObject(ByVal obj As Object)
        If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then
            Marshal.ReleaseComObject(obj)
        End If
    End Sub

End Module
