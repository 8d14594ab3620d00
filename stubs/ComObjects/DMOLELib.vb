' Stand-in for the DMWrappers.DMOLELib COM server, which can't be had here: it makes the
' two-dimensional arrays that the dictionaries fill for their COM clients.
Namespace DMWrappers

    <System.Runtime.InteropServices.ProgId("DMWrappers.DMOLELib")>
    Public Class DMOLELib

        ''' <summary>
        ''' A new Object array with the upper bounds UB1 and UB2.
        ''' </summary>
        Public Function GetDoubleArray(ByVal UB1 As Integer, ByVal UB2 As Integer) As Object
            Dim Result(UB1, UB2) As Object
            Return Result
        End Function
    End Class

End Namespace
