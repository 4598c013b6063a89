Imports System.Threading

''' <summary>
''' Maps a device/atom key to the lowest index it was seen at; -1 marks a key that is stored but
''' unmapped. No method locks itself; callers wrap access in Lock and Unlock.
''' </summary>
Public Class cAtomMapEngine

  Private Const MAXELEMENTS As Integer = 40000
  Private Const REMOVEELEMENTS As Integer = 1000

  Private mapdictionary As New Dictionary(Of Int64, Int32)
  Private mapqueue As New Queue(Of Int64)
  Private lockhandle As New AutoResetEvent(True)

  ''' <summary>
  ''' lock the mapping-engine for direct dictionary manipulations.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Lock()
    lockhandle.WaitOne()
  End Sub

  ''' <summary>
  ''' unlock the mapping-engine, after direct dictionary manipulations.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Unlock()
    lockhandle.Set()
  End Sub

  ''' <summary>
  ''' indicate presence of atom at specified index.
  ''' </summary>
  ''' <param name="atomid"></param>
  ''' <param name="deviceid"></param>
  ''' <param name="index"></param>
  ''' <remarks></remarks>
  Public Sub MapAtom(ByVal atomid As Int32, ByVal deviceid As Int16, ByVal index As Int32)

    Dim i As Int64
    Dim j As Int64
    Dim value As Int32

    i = CLng(deviceid) << 32 Or atomid

    If mapdictionary.TryGetValue(i, value) Then
      ' Keeps the smallest index; a -1 entry accepts any index.
      If value < 0 OrElse index < value Then
        mapdictionary(i) = index
      End If
    Else
      ' At 40000 entries the 1000 oldest keys by first insertion are dropped, including those set
      ' to -1.
      If mapdictionary.Count >= MAXELEMENTS Then
        'remove the oldest elements
        For k As Int32 = 0 To REMOVEELEMENTS - 1
          j = mapqueue.Dequeue()
          mapdictionary.Remove(j)
        Next
      End If

      mapdictionary.Add(i, index)
      mapqueue.Enqueue(i)
    End If

  End Sub

  Public Sub RemapAtom(ByVal atomid As Int32, ByVal deviceid As Int16, ByVal index As Int32)

    Dim i As Int64
    Dim value As Int32

    i = CLng(deviceid) << 32 Or atomid

    ' Only updates keys already present; never adds one.
    If mapdictionary.TryGetValue(i, value) Then
      If value < 0 OrElse index < value Then
        mapdictionary(i) = index
      End If
    End If
  End Sub

  Public Sub UnmapAtom(ByVal atomid As Int32, ByVal deviceid As Int16, ByVal index As Int32)

    Dim i As Int64
    Dim value As Int32

    i = CLng(deviceid) << 32 Or atomid

    If mapdictionary.TryGetValue(i, value) Then
      ' Unmaps when the atom sits at or beyond the given index.
      If index <= value Then
        mapdictionary(i) = -1
      End If
    End If

  End Sub

  Public Sub UnmapAtoms(ByVal index As Int32)

    Dim unmaplist As New List(Of Int64)

    ' Keys are collected first, since assigning through the indexer while enumerating the
    ' dictionary throws.
    For Each e As KeyValuePair(Of Int64, Int32) In mapdictionary
      If index <= e.Value Then
        unmaplist.Add(e.Key)
      End If
    Next

    For i As Int32 = 0 To unmaplist.Count - 1
      mapdictionary(unmaplist(i)) = -1
    Next

  End Sub

  ''' <summary>
  ''' returns the index the atom is mapped to, -1 if it is not mapped.
  ''' </summary>
  ''' <param name="atomid"></param>
  ''' <param name="deviceid"></param>
  ''' <remarks></remarks>
  Public Function GetAtom(ByVal atomid As Int32, ByVal deviceid As Int16) As Int32

    Dim i As Int64
    Dim value As Int32

    i = CLng(deviceid) << 32 Or atomid

    If Not mapdictionary.TryGetValue(i, value) Then
      value = -1
    End If

    Return value
  End Function

End Class
