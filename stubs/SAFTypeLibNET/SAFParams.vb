' Stand-in for the SAF host's params type library (Mellaria.SAF.SAFParamsTypeLib), its service
' functions (Mellaria.SAF.ServFunctions) and VB6Helper: a tree of named values with attributes.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable(Of ISAFParams)
        ReadOnly Property Name As String
        Property Value As Object
        Property Attribute(attributeName As String) As Object
        Function Exists(childName As String) As Boolean
        Function Item(childName As String) As ISAFParams
        Function Add(childName As String) As ISAFParams
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly _children As New List(Of ISAFParams)
        Private ReadOnly _attributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String Implements ISAFParams.Name
        Public Property Value As Object Implements ISAFParams.Value

        Public Property Attribute(attributeName As String) As Object Implements ISAFParams.Attribute
            Get
                Return If(_attributes.ContainsKey(attributeName), _attributes(attributeName), Nothing)
            End Get
            Set(value As Object)
                _attributes(attributeName) = value
            End Set
        End Property

        Public Function Exists(childName As String) As Boolean Implements ISAFParams.Exists
            Return Item(childName) IsNot Nothing
        End Function

        Public Function Item(childName As String) As ISAFParams Implements ISAFParams.Item
            Return _children.Find(Function(c) String.Equals(c.Name, childName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Add(childName As String) As ISAFParams Implements ISAFParams.Add
            Dim child As New SAFParams(childName)
            _children.Add(child)
            Return child
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ISAFParams) Implements IEnumerable(Of ISAFParams).GetEnumerator
            Return _children.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Mellaria.SAF

    Public Module ServFunctions
        ''' <summary>The value of the child node, or of one of its attributes; assigning creates the child.</summary>
        Public Property ParamsValue(params As ISAFParams, name As String, Optional attribute As String = "") As Object
            Get
                If Not params.Exists(name) Then Return Nothing
                Return If(attribute = "", params.Item(name).Value, params.Item(name).Attribute(attribute))
            End Get
            Set(value As Object)
                Dim node As ISAFParams = If(params.Item(name), params.Add(name))
                If attribute = "" Then node.Value = value Else node.Attribute(attribute) = value
            End Set
        End Property

        Public Function ParamsObject(params As ISAFParams, name As String) As ISAFParams
            Return params.Item(name)
        End Function
    End Module

End Namespace

Namespace VB6Helper

    Public Module VB6Helper
        Public Function CreateParams() As ISAFParams
            Return New SAFParams("")
        End Function
    End Module

End Namespace
