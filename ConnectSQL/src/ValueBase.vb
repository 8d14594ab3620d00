' Mutable holder for one typed value, used as the dictionary entry that ParameterBase reads and
' writes through Value.
Option Compare Binary
Option Explicit On
Option Strict On

Friend Class ValueBase(Of T)

#Region "Properties"

    Private pValue As T
    Public Property Value() As T
        Get
            Return pValue
        End Get
        Set(ByVal value As T)
            pValue = Value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(mValue As T)
        pValue = mValue
    End Sub

#End Region
End Class
