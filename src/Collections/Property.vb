' Keeps named values as Property objects inside a Visual Basic Collection, and lets callers fetch
' them by one-based position or by key, or count them. Enumeration hands out a private enumerator
' that holds a position counter and reads each item back through the collection's integer indexer,
' so For Each order follows positions 1 to Count.
Namespace Collections
    <DebuggerStepThrough()> _
    Public Class [Property]

        ' holds a single parameter (or attribute)

        ' Named value (string)

        Protected MyName As String ' name
        Protected MyValue As Object ' can store any type (typically value is string)

#Region "Routines"

        Public Sub New(ByVal Name As String, ByVal Value As Object)
            ' create new parameter with given value

            MyName = Name
            MyValue = Value

        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Name() As String
            Get
                Return (MyName)
            End Get
        End Property
        Public ReadOnly Property Value() As Object
            Get
                Return (MyValue)
            End Get
        End Property

#End Region

    End Class

    <DebuggerStepThrough()> _
    Public Class PropertyCollection
        Implements System.Collections.IEnumerable

        Protected MyPropertyCollection As Collection

#Region "Constructors"

        Public Sub New()
            MyPropertyCollection = New Collection
        End Sub

#End Region

#Region "Methods"

        ' methods:
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Each call builds a fresh enumerator whose position starts at 0, so separate loops
            ' never share a position.
            Return New PropertyEnumerator(Me)
        End Function

#End Region

#Region "Properties"

        ' properties:
        Default Public ReadOnly Property Item(ByVal Index As Integer) As [Property]
            Get
                ' Collection positions are one-based, so index 1 returns the first property.
                Return (MyPropertyCollection(Index))
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As String) As [Property]
            Get
                ' The string form looks the item up by the key it was stored under rather than by
                ' position.
                Return (MyPropertyCollection(Index))
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return MyPropertyCollection.Count
            End Get
        End Property

#End Region

#Region "Contained Enumerator Class"

        <DebuggerStepThrough()> _
        Private Class PropertyEnumerator
            Implements IEnumerator

            Private Position As Integer
            Private MyProperties As PropertyCollection
            Public Sub New(ByVal Properties As PropertyCollection)
                ' initialize private member variables
                MyProperties = Properties

            End Sub
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' return current item
                    Return MyProperties(Position)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Position is bumped before Current reads it, so with Count 2 the calls go 0 to 1
                ' (True), then 1 to 2 (True), then stay at 2 and return False, visiting items 1
                ' and 2.
                If Position < MyProperties.Count Then
                    Position += 1
                    Return True
                End If
                Return False
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                ' Setting 0 makes the next MoveNext land on item 1 again.
                Position = 0
            End Sub
        End Class

#End Region

    End Class

End Namespace
