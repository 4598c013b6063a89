''' <summary>
''' contains all data needed to recreate a cached atom.
''' </summary>
''' <remarks></remarks>
Public Class cAtomCache

  Public deviceid As Int16
  Public atomid As Int32
  Public size As Int32
  Public index As Byte()
  ''' <summary>
  ''' Set by InvalidateAtom; the next CacheAtom for this key refills size and index.
  ''' </summary>
  Public invalid As Boolean

End Class
