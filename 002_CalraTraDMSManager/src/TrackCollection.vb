' Keeps Track objects in a keyed, ordered collection built on NameObjectCollectionBase, and lets
' For Each walk the tracks themselves rather than the keys the base class enumerates. Tracks can
' be added with or without a key, and found or removed by key or by index.
' TrackCollectionEnumerator reads each track back through the integer indexer, so enumeration
' follows insertion order and sees the current count.
Imports System.Collections.Specialized

Public Class TrackCollection
    Inherits NameObjectCollectionBase

    Default Public ReadOnly Property Item(ByVal Key As String) As Track
        Get
            ' Get the collection based on the name key
            Return DirectCast(Me.BaseGet(Key), Track)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Track
        Get
            ' Get the collection based on the index value of the collection
            Dim ThisTrack As Track

            Try
                ' An index outside the collection raises an exception here, which is caught so the
                ' caller gets Nothing instead.
                ThisTrack = DirectCast(Me.BaseGet(Index), Track)
            Catch
                ThisTrack = Nothing
            End Try

            Return ThisTrack
        End Get
    End Property

    Public Sub Add(ByVal Value As Track, ByVal Key As String)
        ' Add a collection with a specific key
        Me.BaseAdd(Key, Value)
    End Sub

    Public Sub Add(ByVal Value As Track)
        ' Add a collection without a key
        Me.BaseAdd(Nothing, Value)
    End Sub

    Public Sub Remove(ByVal Key As String)
        Me.BaseRemove(Key)
    End Sub

    Public Function Contains(ByVal Key As String) As Boolean
        ' This returns False both for a key that is absent and for a key stored with a Nothing
        ' track.
        Return Me.BaseGet(Key) IsNot Nothing
    End Function

    Public Sub Remove(ByVal Index As Integer)
        Me.BaseRemoveAt(Index)
    End Sub

    Public Sub Clear()
        Me.BaseClear()
    End Sub

    ' Enumerates the tracks themselves for For Each
    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        Return New TrackCollectionEnumerator(Me)
    End Function
End Class

Public Class TrackCollectionEnumerator
    Implements IEnumerator
    ''' <summary>
    ''' The index starts before the first track, so the first MoveNext lands on index 0.
    ''' </summary>
    Private m_Index As Integer = -1
    Private m_Tracks As TrackCollection
    Private m_HasCurrent As Boolean

    Friend Sub New(ByVal Tracks As TrackCollection)
        m_Tracks = Tracks
    End Sub

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            If (m_HasCurrent) Then
                Return m_Tracks(m_Index)
            Else
                Throw New InvalidOperationException
            End If
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        m_Index = m_Index + 1
        ' Count is read on every call, so tracks added or removed during a walk change where it
        ' stops.
        If m_Index >= m_Tracks.Count Then
            m_HasCurrent = False
        Else
            m_HasCurrent = True
        End If
        Return m_HasCurrent
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        m_Index = -1
    End Sub
End Class
