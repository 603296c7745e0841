Imports SyncFilesCommon
Imports SyncFileTaskLib
Imports SPICommonLib
Imports QuaroTo

Namespace SyncFilesRoot
''' <summary>
''' Holds a list of volume objects. Created at volume info level for select case logic in copy code.
''' </summary>
Friend Class SPIVolumeSet
    Implements IDisposable
    Private Const ModuleName As String = "SPIVolumeSet"

    'volume infolist
    Private m_Volumes() As SPIVolumeInfo
    Private m_NumVolumes As Integer
    Private m_Server As SPIServerItem

    ''' <summary>
    ''' Must be called before adding volumes.
    ''' </summary>
    Public Sub Attach(ByVal Server As SPIServerItem)
        m_Server = Server
    End Sub
    Public ReadOnly Property HasRemovableDrive() As Boolean
        Get
            ' These values are kept for the life of this instance, so the answer is worked out on
            ' the first read and volumes added later are not looked at.
            Static flgIsCached As Boolean = False
            Static flgHasCDDrive As Boolean = False
            Dim i As Integer
            If flgIsCached Then Return flgHasCDDrive
            flgIsCached = True
            ' Slot 0 is never used.
            For i = 1 To m_NumVolumes

                If m_Volumes(i).DriveType = SPIAgentSetLib.SPIAgentItem.DriveTypes.DbDriveRemovable Then flgHasCDDrive = True

            Next
            Return flgHasCDDrive
        End Get

    End Property
    ''' <summary>
    ''' Pass in either source or target depending on with which volumes are being built.
    ''' </summary>
    Public Function Add(ByRef clsRootPath As SPIRootPathItem) As SPIVolumeInfo
        Dim i As Integer
        Dim objVolume As SPIVolumeInfo = Nothing

        Dim lngErrnum As Integer = SPIMsgManager.cSPI.SPI_RoutinePush("SPIVolumeSet.Add", -2)
        For i = 1 To m_NumVolumes
            ' Drives are compared without case, so "C:" and "c:" share one volume and each drive
            ' is added only once.
            If m_Volumes(i).DrivePath.ToLower = clsRootPath.RootPathParts.Drive.ToLower Then
                objVolume = m_Volumes(i)
                Exit For
            End If
        Next

        If objVolume Is Nothing Then
            objVolume = New SPIVolumeInfo
            objVolume.Attach(clsRootPath, False)
            m_NumVolumes += 1
            ' Slots start at 1. The array begins with slots 0 to 5, so the sixth volume grows it
            ' to 11.
            If m_NumVolumes > UBound(m_Volumes) Then
                ReDim Preserve m_Volumes(m_NumVolumes + 5)
            End If

            m_Volumes(m_NumVolumes) = objVolume

        End If
        Add = objVolume
        'NOTE: initialize volume later in case we need to add items from VSS or VER.

        SPIMsgManager.cSPI.SPI_RoutinePop(lngErrnum)
    End Function
    Public Function Item(ByVal Index As Integer) As SPIVolumeInfo
        ' Index runs from 1 to Count. An index above Count but inside the array returns Nothing.
        Item = m_Volumes(Index)
    End Function
    Public Function Count()
        Count = m_NumVolumes
    End Function
    Public Sub Destructor()
        Dim i As Integer
        Dim lngErrnum As Integer = SPIMsgManager.cSPI.SPI_RoutinePush("SPIVolumeSet.Destructor", -2)
        For i = 1 To m_NumVolumes
            m_Volumes(i).Dispose()
            m_Volumes(i) = Nothing
        Next
        'you never destroy server; it was just a copy of something global
        m_Server = Nothing
        System.GC.SuppressFinalize(Me)
        SPIMsgManager.cSPI.SPI_RoutinePop(lngErrnum)
    End Sub
    Public Sub New()
        ReDim m_Volumes(5)
    End Sub

#Region " IDisposable Support "

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' False means the call is not from a finalizer, so the volumes are disposed through
        ' Destructor.
        Dispose(False)
        System.GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                SPIMsgManager.cSPI.cSPILog.InsertMsg("SPIVolumeSet.Finalize called", True, True)
            Else
                Dim lngErrNum As Integer = SPIMsgManager.cSPI.SPI_RoutinePush("SPIVolumeSet.Dispose", -2)
                Destructor()
                SPIMsgManager.cSPI.SPI_RoutinePop(lngErrNum)
            End If
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            SPIMsgManager.cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

#End Region

End Class
End Namespace
