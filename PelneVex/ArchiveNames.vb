' The archive version names that both the worker (009) and the file-IO service (016) read and
' build.
Namespace Global.PelneVex
Public Module ArchiveNames
  Public Function ArchiveExtractType(ByVal FileName As String) As MELRADEXEnums.ArchInternalTypes
    Dim ArchiveType As String, ArchiveCode As MELRADEXEnums.ArchInternalTypes

    ' The code sits just before the four-character ".~~A" suffix, so a 14-character name gives
    ' position 10. Names under five characters give a start below 1, which Mid rejects.
    ArchiveType = Mid(FileName, Len(FileName) - 4, 1)

    Select Case ArchiveType
      Case MFTEnums.ArchFT_File : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eFile
      Case MFTEnums.ArchFT_Attr : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eAttr
      Case MFTEnums.ArchFT_Delete : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eDelete
      Case MFTEnums.ArchFT_DirAdd : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eDirAdd
      Case MFTEnums.ArchFT_DirDel : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eDirDel
      Case MFTEnums.ArchFT_AttrCr : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eAttrCr
      Case MFTEnums.ArchFT_DirAddCr : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eDirAddCr
      Case MFTEnums.ArchFT_FileCr : ArchiveCode = MELRADEXEnums.ArchInternalTypes.eFileCr
      ' An unmatched character leaves ArchiveCode at its zero default.
      Case Else
    End Select

    Return ArchiveCode

  End Function

  Public Function ArchiveBuildName(ByVal FileName As String, ByVal Version As Integer, _
   ByVal ArchiveCode As MELRADEXEnums.ArchInternalTypes) As String
    Dim ArchiveName As String, ArchiveType As String = ""

    ' Len returns 0 for Nothing too, so both are rejected.
    If Len(FileName) = 0 Then
      Throw New ApplicationException(SPICommonSource.SPI_Msg(6664))
    End If

    Select Case ArchiveCode
      Case MELRADEXEnums.ArchInternalTypes.eFile : ArchiveType = MFTEnums.ArchFT_File
      Case MELRADEXEnums.ArchInternalTypes.eAttr : ArchiveType = MFTEnums.ArchFT_Attr
      Case MELRADEXEnums.ArchInternalTypes.eDelete : ArchiveType = MFTEnums.ArchFT_Delete
      Case MELRADEXEnums.ArchInternalTypes.eDirAdd : ArchiveType = MFTEnums.ArchFT_DirAdd
      Case MELRADEXEnums.ArchInternalTypes.eDirDel : ArchiveType = MFTEnums.ArchFT_DirDel
      Case MELRADEXEnums.ArchInternalTypes.eAttrCr : ArchiveType = MFTEnums.ArchFT_AttrCr
      Case MELRADEXEnums.ArchInternalTypes.eDirAddCr : ArchiveType = MFTEnums.ArchFT_DirAddCr
      Case MELRADEXEnums.ArchInternalTypes.eFileCr : ArchiveType = MFTEnums.ArchFT_FileCr
      ' An unmatched code leaves ArchiveType empty, so the name gets no type character.
      Case Else
    End Select

    ' Version 7 becomes "0007". Longer versions keep all their digits, and extraction still works
    ' because it counts from the end.
    ArchiveName = FileName & "~" & Version.ToString("0000") & ArchiveType & ".~~A"
    Return ArchiveName
  End Function

End Module
End Namespace
