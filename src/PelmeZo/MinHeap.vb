Namespace PelmeZo
''' <summary>
''' Binary min-heap in two parallel arrays: the key and value of a node share one index. The
''' children of i are at 2i+1 and 2i+2, so keys(0) is always the smallest.
''' </summary>
Public Class MinHeap(Of T)
    Private Shared DEFAULT_CAPACITY As Integer = 64
    Dim values() As T
    Dim keys() As Double
    Dim iSize As Integer
    Dim iCapacity As Integer
    ' <summary> 
    ' Default constructor
    ' </summary> 
    Public Sub New()
        Me.New(DEFAULT_CAPACITY)
    End Sub

    ' <summary> 
    ' Overloaded class constructor 
    ' </summary> 
    ' <param name="iCapacity">Starting capacity of the heap</param>
    Public Sub New(ByVal iCapacity As Integer)
        ReDim values(iCapacity - 1)
        ReDim keys(iCapacity - 1)
        Capacity = iCapacity
        Size = 0
    End Sub

    ' <summary> 
    ' Property to hold the size of the heap object
    ' </summary> 
    Property Size() As Integer
        Get
            Return iSize
        End Get
        Private Set(ByVal iValue As Integer)
            iSize = iValue
        End Set
    End Property
   
    ' <summary> 
    ' Property to hold the max capacity of the heap object
    ' </summary> 
    Property Capacity() As Integer
        Get
            Return iCapacity
        End Get
        Private Set(ByVal iValue As Integer)
            iCapacity = iValue
        End Set
    End Property

    ' <summary> 
    ' Insert a new element to the Minheap
    ' </summary> 
    ' <param name="key">Key of the node</param>
    ' <param name="value">Value of the node</param>
    Public Sub Insert(ByVal key As Double, ByVal value As T)
        If Size >= Capacity Then
            'Need to resize the heap
            Capacity *= 2
            ' For example, 64 grows to 128. Old entries keep their indexes, so heap order survives
            ' the copy.
            Dim tempvalues(Capacity - 1) As T
            Array.Copy(values, tempvalues, values.Length)
            values = tempvalues

            Dim tempkeys(Capacity - 1) As Double
            Array.Copy(keys, tempkeys, keys.Length)
            keys = tempkeys
        End If

        values(Size) = value
        keys(Size) = key
        ' Runs before Size is incremented. This works because Upheap only walks toward index 0 and
        ' never reads Size.
        Upheap(Size)

        Size += 1
    End Sub

    ' <summary> 
    '  Removes the minimum element from the Minheap
    ' </summary> 
    Public Sub RemoveMin()
        If Size = 0 Then
            Throw New Exception()
        End If

        'Make the last node the new root
        Size -= 1
        ' Size is already decremented, so Size now indexes the old last node. Downheap then stops
        ' before that slot.
        values(0) = values(Size)
        keys(0) = keys(Size)
        ' Clears the vacated slot so the array no longer holds the removed item. When the heap had
        ' one node, this clears the root itself.
        values(Size) = Nothing

        Downheap(0)
    End Sub

    ' <summary> 
    '  Retrieve the minimum element in the Minheap
    ' </summary> 
    Public ReadOnly Property Min() As T
        Get
            If Size = 0 Then
                Throw New Exception()
            End If

            Return values(0)
        End Get
    End Property

    ' <summary> 
    '  Retrieve the minimum key in the Minheap
    ' </summary> 
    Public ReadOnly Property MinKey() As Double
        Get
            If Size = 0 Then
                Throw New Exception()
            End If

            Return keys(0)
        End Get
    End Property

    ' <summary> 
    ' Heapify a Minheap after an insert
    ' </summary> 
    ' <param name="iPosition">Position to exchange</param>
    Private Sub Upheap(ByVal iPosition As Integer)
        ' Integer division gives the parent. For example, positions 3 and 4 both have parent 1.
        Dim compareTo As Integer = (iPosition - 1) \ 2
        ' The strict comparison stops on equal keys, so items with equal keys come out in no set
        ' order.
        While (iPosition <> 0 AndAlso keys(iPosition) < keys(compareTo))
            'Swap the two
            Dim tmpval As T = values(compareTo)
            Dim tmpkey As Double = keys(compareTo)
            values(compareTo) = values(iPosition)
            keys(compareTo) = keys(iPosition)
            values(iPosition) = tmpval
            keys(iPosition) = tmpkey

            iPosition = compareTo
            compareTo = (iPosition - 1) \ 2
        End While
    End Sub

    ' <summary> 
    ' Heapify a Minheap after delete
    ' </summary> 
    ' <param name="iPosition">Position to exchange</param>
    Private Sub Downheap(ByVal iPosition As Integer)
        Dim compareTo As Integer = iPosition * 2 + 1
        While compareTo < Size
            ' Swap with the smaller child, so the new parent is no larger than either child.
            If (compareTo + 1) < Size AndAlso keys(compareTo) > keys(compareTo + 1) Then
                compareTo += 1
            End If

            If keys(iPosition) > keys(compareTo) Then
                'Swap the two
                Dim tmpval As T = values(compareTo)
                Dim tmpkey As Double = keys(compareTo)
                values(compareTo) = values(iPosition)
                keys(compareTo) = keys(iPosition)
                values(iPosition) = tmpval
                keys(iPosition) = tmpkey
            Else
                Return
            End If

            iPosition = compareTo
            compareTo = iPosition * 2 + 1
        End While
    End Sub

End Class
End Namespace
