Imports System.Threading

''' <summary>
''' supports caching in-use atoms, involved in stream parsing.
''' </summary>
''' <remarks></remarks>
Public Class cAtomCacheEngine

  ''' <summary>
  ''' sets maximum size of cache in bytes (10Mb).
  ''' </summary>
  ''' <remarks></remarks>
  Private Const MAXSIZE As Integer = 10 * 1024 * 1024

  ''' <summary>
  ''' sets interval between complete cache resets (10 minutes).
  ''' </summary>
  ''' <remarks></remarks>
  Private Const RESETINTERVAL As Integer = 600000

  ''' <summary>
  ''' contains atomid/deviceid pairs with all data needed to recreate the atom.
  ''' </summary>
  ''' <remarks></remarks>
  Private atomcachedictionary As New Dictionary(Of Int64, cAtomCache)

  ''' <summary>
  ''' next atomids to be removed.
  ''' </summary>
  ''' <remarks></remarks>
  Private atomqueue As New Queue(Of Int64)

  ''' <summary>
  ''' total size of all atoms, currently cached.
  ''' </summary>
  ''' <remarks></remarks>
  Private atomsize As Integer

  ''' <summary>
  ''' Clears the whole cache every 10 minutes, first after one interval, whatever its size.
  ''' </summary>
  Private resettimer As New Timer(AddressOf resettimerwork, Nothing, RESETINTERVAL, RESETINTERVAL)

  ''' <summary>
  ''' Starts signalled and serves as a lock: every WaitOne needs a Set on each exit path, and a
  ''' thread must not wait twice.
  ''' </summary>
  Private atomhandle As New AutoResetEvent(True)

  Public Sub Close()
    ' Stops further callbacks before disposing; a callback already running may still complete.
    resettimer.Change(-1, -1)
    resettimer.Dispose()
  End Sub

  ''' <summary>
  ''' returns cached atom if available, returns nothing otherwise.
  ''' </summary>
  ''' <param name="deviceid"></param>
  ''' <param name="atomid"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetAtom(ByVal deviceid As Int16, ByVal atomid As Int32) As cAtomCache

    Dim id As Int64
    Dim atomcache As cAtomCache = Nothing

    ' Key is deviceid in the high 32 bits and atomid in the low: deviceid 3, atomid 5 gives
    ' &H300000005. atomid is sign-extended, so only non-negative values leave the deviceid bits
    ' intact.
    id = CLng(deviceid) << 32 Or atomid

    atomhandle.WaitOne()
    atomcachedictionary.TryGetValue(id, atomcache)
    atomhandle.Set()

    Return atomcache
  End Function

  ''' <summary>
  ''' store atom in cache with all info needed to recreate it.
  ''' </summary>
  ''' <param name="deviceid"></param>
  ''' <param name="atomid"></param>
  ''' <param name="size"></param>
  ''' <param name="index"></param>
  ''' <remarks></remarks>
  Public Sub CacheAtom(ByVal deviceid As Int16, ByVal atomid As Int32, ByVal size As Int32, ByVal index As Byte())

    Dim id As Int64
    Dim atomcache As cAtomCache = Nothing

    id = CLng(deviceid) << 32 Or atomid

    atomhandle.WaitOne()

    ' An existing key is never queued twice; a valid entry stays unchanged.
    If atomcachedictionary.TryGetValue(id, atomcache) Then
      If atomcache.invalid Then
        atomsize = atomsize - atomcache.size + size
        atomcache.size = size
        atomcache.index = index
        atomcache.invalid = False
      End If
      atomhandle.Set()
      Return
    End If

    'size limit reached, remove first-in atoms
    If (atomsize > MAXSIZE) Then
      ' Eviction runs only while already above 10 MB, so after the add the total can exceed it by
      ' one atom.
      Do
        Dim nextid As Int64 = atomqueue.Dequeue

        atomcachedictionary.TryGetValue(nextid, atomcache)
        If Not atomcache Is Nothing Then
          atomcachedictionary.Remove(nextid)
          atomsize = atomsize - atomcache.size
        End If
      Loop Until atomsize <= MAXSIZE
    End If

    'store new atom
    atomcache = New cAtomCache()
    atomcache.deviceid = deviceid
    atomcache.atomid = atomid
    atomcache.size = size
    atomcache.index = index

    atomcachedictionary.Add(id, atomcache)
    atomqueue.Enqueue(id)
    atomsize += size
    atomhandle.Set()

  End Sub

  Public Sub InvalidateAtom(ByVal deviceid As Int16, ByVal atomid As Int32)

    Dim id As Int64
    Dim atomcache As cAtomCache = Nothing

    id = CLng(deviceid) << 32 Or atomid

    atomhandle.WaitOne()
    If atomcachedictionary.TryGetValue(id, atomcache) Then
      atomcache.invalid = True
    End If
    atomhandle.Set()
  End Sub

  Private Sub resettimerwork(ByVal state As Object)

    atomhandle.WaitOne()
    atomcachedictionary.Clear()
    atomqueue.Clear()
    atomsize = 0
    atomhandle.Set()

  End Sub

End Class
