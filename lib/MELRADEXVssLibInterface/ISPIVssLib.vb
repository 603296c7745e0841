Imports DorleTra

''' <summary>One VSS snapshot: SPIVss creates one per volume from the loaded library.</summary>
Public Interface ISPIVssLib
  ''' <summary>Hands the caller's common object (log, messages) to the library.</summary>
  Sub Initialize(Common As MELRADEXCommon)
  ''' <summary>Takes a snapshot of the volume and returns its path; problems come back in Ex.</summary>
  Function DoSnapShot(VolumePath As String, ByRef Ex As MELRADEXException) As String
  ''' <summary>Releases the snapshot taken by DoSnapShot.</summary>
  Sub RelSnapshot()
End Interface
