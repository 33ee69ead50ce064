' Models one node of a tree in which each node keeps an ordered list of child nodes, an optional
' lazily created element array, a depth and an (Xs, Ys) pair. Tallies of nodes, depth-zero
' children and elements are shared by every instance, so any node reports totals for all nodes
' created so far. AddNode and AddElement update those tallies as the tree is filled, and Dispose
' resets them.
Namespace OOCKernel
<Serializable()>
Public Class cTORTERIO_TreeNode

    Implements IDisposable

    ''' <summary>
    ''' Children are appended in call order by AddNode; Dispose clears only the first four slots.
    ''' </summary>
    Private pSubNodes As New Collections.ArrayList

    Private pElements As TORTERIOArray
    Private pXs As Double
    Private pYs As Double
    Private pDepth As Long

    ''' <summary>
    ''' Constructor raises the node tally, AddNode the end tally, and AddElement the element tally,
    ''' whichever node receives the call.
    ''' </summary>
    Shared pNodeCount As Long
    Shared pElementCount As Long
    Shared pNodeEndCount As Long

    ''' <summary>
    ''' Largest element count held by any one node: if nodes hold 3 and then 5 elements, this
    ''' becomes 5 and stays there.
    ''' </summary>
    Shared pMaxElementCount As Long
    Shared pMinElementCount As Long


    Public Sub New(ByVal Depth As Long)

        pDepth = Depth

        pNodeCount += 1

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing a slot that a node with fewer than four children lacks raises an error; Resume
        ' Next skips it so the reset below still runs.
        On Error Resume Next

        pSubNodes.Item(0) = Nothing
        pSubNodes.Item(1) = Nothing
        pSubNodes.Item(2) = Nothing
        pSubNodes.Item(3) = Nothing

        ' These counters are shared, so disposing any node zeroes them for every node.
        pElementCount = 0
        pNodeCount = 0
        pNodeEndCount = 0
        pMaxElementCount = 0

        pElements = Nothing

        On Error GoTo 0
    End Sub

    Public Property Depth() As Long
        Get

            Return pDepth

        End Get
        Set(ByVal value As Long)

            pDepth = value

        End Set
    End Property

    Public ReadOnly Property NodeCount() As Long
        Get

            Return pNodeCount

        End Get
    End Property
    Public ReadOnly Property NodeEndCount() As Long
        Get

            Return pNodeEndCount

        End Get
    End Property

    Public ReadOnly Property ElementCount() As Long
        Get

            Return pElementCount

        End Get

    End Property

    Public Property Xs() As Double
        Get

            Return pXs

        End Get

        Set(ByVal value As Double)

            pXs = value

        End Set

    End Property

    Public Property Ys() As Double
        Get

            Return pYs

        End Get
        Set(ByVal value As Double)

            pYs = value

        End Set

    End Property

    Public Property SubNodes() As Collections.ArrayList
        Get

            Return pSubNodes

        End Get

        Set(ByVal value As Collections.ArrayList)

            pSubNodes = value

        End Set

    End Property

    Public ReadOnly Property Elements() As TORTERIOArray
        Get

            Return pElements

        End Get
    End Property

    Public Property MaxElementCount() As Long
        Get
            Return pMaxElementCount
        End Get
        Set(ByVal Value As Long)
            pMaxElementCount = Value
        End Set
    End Property

    Public Property MinElementCount() As Long
        Get
            Return pMinElementCount
        End Get
        Set(ByVal Value As Long)
            pMinElementCount = Value
        End Set
    End Property

    Public Sub AddNode(ByVal SubNode As cTORTERIO_TreeNode)

        If (SubNode Is Nothing) = False Then

            pSubNodes.Add(SubNode)

            ' A child counts as an end node only if its depth is zero when added; changing Depth
            ' afterwards leaves the tally unchanged.
            If SubNode.Depth = 0 Then

                pNodeEndCount += 1

            End If

        End If

    End Sub

    Public Sub AddElement(ByVal tObject As Object)

        ' Elements returns Nothing until the first element is added.
        If pElements Is Nothing Then
            pElements = New TORTERIOArray
        End If


        pElements.TreeToBuild = False


        pElementCount += 1
        pElements.Add(tObject)

        If pElements.Count > pMaxElementCount Then
            pMaxElementCount = pElements.Count
        End If


    End Sub

End Class
End Namespace
