Imports System.Runtime.Serialization

Namespace classes

    ''' <summary>
    ''' Named values kept in insertion order. The default property takes a 0-based place and gives the
    ''' key there, so actions(0) is the name of action 1. Item(Integer) gives the value at a 1-based
    ''' place, and Item(String) the value under a key.
    ''' </summary>
    <Serializable()>
    Public Class hsCollection
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Adds the value under key, replacing a value already there.
        ''' </summary>
        Public Shadows Sub Add(ByVal value As Object, ByVal key As String)
            MyBase.Item(key) = value
        End Sub

        Default Public Shadows ReadOnly Property KeyAt(ByVal index As Integer) As String
            Get
                Return Keys.ElementAt(index)
            End Get
        End Property

        Public Overloads ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return Values.ElementAt(index - 1)
            End Get
        End Property
    End Class

    <Serializable()>
    Public Class Trigger
        Inherits hsCollection

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    <Serializable()>
    Public Class Action
        Inherits hsCollection

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    ''' <summary>
    ''' The house and unit code that the "" device form keeps in a device's plug-in data.
    ''' </summary>
    <Serializable()>
    Public Class SampleClass
        Public houseCode As String
        Public deviceCode As String
    End Class

End Namespace
