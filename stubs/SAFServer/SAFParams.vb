' Stand-in for the server's parameter library (Mellaria.SAF.SAFParamsTypeLib and its
' implementation Mellaria.SAF.SAFParams): a tree of named values, each node holding a value and
' ordered named children.

Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable
        Property Name As String
        Property Value As Object
        ReadOnly Property Count As Integer
        Function Exists(ByVal Name As String) As Boolean
        ''' <summary>The child of that name; made when missing and Create is set, else Nothing.</summary>
        Function Child(ByVal Name As String, Optional ByVal Create As Boolean = False) As ISAFParams
        Sub Remove(ByVal Name As String)
    End Interface

    Public Interface ISAFTextParam
        Inherits ISAFParams
    End Interface

End Namespace

Namespace Mellaria.SAF.SAFParams

    Public Class SAFParams
        Implements SAFParamsTypeLib.ISAFTextParam

        Private ReadOnly mChildren As New List(Of SAFParamsTypeLib.ISAFParams)

        Public Property Name As String = "" Implements SAFParamsTypeLib.ISAFParams.Name
        Public Property Value As Object Implements SAFParamsTypeLib.ISAFParams.Value

        Public ReadOnly Property Count As Integer Implements SAFParamsTypeLib.ISAFParams.Count
            Get
                Return mChildren.Count
            End Get
        End Property

        Public Function Exists(ByVal Name As String) As Boolean Implements SAFParamsTypeLib.ISAFParams.Exists
            Return Child(Name) IsNot Nothing
        End Function

        Public Function Child(ByVal Name As String, Optional ByVal Create As Boolean = False) As SAFParamsTypeLib.ISAFParams Implements SAFParamsTypeLib.ISAFParams.Child
            For Each c In mChildren
                If String.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            If Not Create Then Return Nothing
            Dim n As New SAFParams With {.Name = Name}
            mChildren.Add(n)
            Return n
        End Function

        Public Sub Remove(ByVal Name As String) Implements SAFParamsTypeLib.ISAFParams.Remove
            mChildren.RemoveAll(Function(c) String.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mChildren.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
