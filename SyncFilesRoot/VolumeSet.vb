' Groups root paths by the drive or share they sit on, keeping one VolumeInfo per distinct volume
' in a 1-based array that grows as needed. Add returns the matching VolumeInfo or creates and
' attaches a new one. Item, Count and HasRemovableDrive read that list. Dispose runs Destructor,
' which disposes every stored VolumeInfo.
Option Strict Off
Option Explicit On

Imports SPIFileIOShared
Imports SPIStdEnumLib

Namespace SyncFilesRoot
Friend Class VolumeSet
    Implements IDisposable

    Const ModuleName As String = "VolumeSet"
    ''' <summary>
    ''' Slot 0 is never used; volumes occupy 1 through m_NumVolumes, so five fit before the first
    ''' growth.
    ''' </summary>
    Private m_Volumes(5) As VolumeInfo
    Private m_NumVolumes As Integer

    Readonly Property HasRemovableDrive As Boolean
        Get
            ' These Static locals cache the answer on the first read, so volumes added after that
            ' read are never checked.
            Static IsCalculated As Boolean
            Static IsRemovable As Boolean

            If Not IsCalculated Then
                IsCalculated = True
                For VolNum As Integer = 1 To m_NumVolumes
                    If m_Volumes(VolNum).DriveType = SPIEnums.DriveTypes.Removable Then
                        IsRemovable = True
                    End If
                Next VolNum
            End If

            Return IsRemovable
        End Get
    End Property

    Function Add(ByVal clsRootPath As RootPathItem) As VolumeInfo

        Dim volfound As VolumeInfo = Nothing

        Dim EntryPoint As Integer
        EntryPoint = cSPI.SPIEnter("VolumeSet.Add")

        For VolNum As Integer = 1 To m_NumVolumes
            ' The match ignores case, and the drive or share first passes through
            ' SPI_BackslashAtEnd, so roots on the same volume share one VolumeInfo.
            If m_Volumes(VolNum) IsNot Nothing AndAlso
                    m_Volumes(VolNum).DrivePath.ToUpperInvariant() = cSPI.SPI_BackslashAtEnd(clsRootPath.RootPathInfo.DriveOrShare.ToUpperInvariant()) Then
                volfound = m_Volumes(VolNum)
                Exit For
            End If
        Next VolNum

        If volfound Is Nothing Then
            volfound = New VolumeInfo
            volfound.Attach(clsRootPath)
            m_NumVolumes = m_NumVolumes + 1
            ' Grows with headroom: adding the sixth volume makes 6 exceed UBound 5, so the array
            ' is resized to 0 to 11.
            If m_NumVolumes > UBound(m_Volumes) Then ReDim Preserve m_Volumes(m_NumVolumes + 5)
            m_Volumes(m_NumVolumes) = volfound
        End If

        Add = volfound

        cSPI.SPIExit(EntryPoint)

    End Function

    ''' <summary>
    ''' Index is 1-based, as in the storage above.
    ''' </summary>
    Function Item(ByVal Index As Integer) As VolumeInfo

        Item = m_Volumes(Index)

    End Function

    ''' <summary>
    ''' Has no declared type, so under Option Strict Off it returns Object.
    ''' </summary>
    Function Count()

        Count = m_NumVolumes

    End Function

    Public Sub Destructor()

        Dim VolNum As Integer

        Dim EntryPoint As Integer
        EntryPoint = cSPI.SPIEnter("VolumeSet.Destructor")

        ' Slots are cleared but m_NumVolumes is kept, so Item returns Nothing for them afterwards.
        For VolNum = 1 To m_NumVolumes
            If m_Volumes(VolNum) IsNot Nothing Then
                m_Volumes(VolNum).Dispose()
                m_Volumes(VolNum) = Nothing
            End If
        Next VolNum

        GC.SuppressFinalize(Me)

        cSPI.SPIExit(EntryPoint)

    End Sub

    Sub New()
    End Sub

    Private disposedValue As Boolean        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim EntryPoint As Integer
                Try
                    EntryPoint = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name)
                    Destructor()

                Catch ex As Exception
                    ' Errors are reported rather than rethrown, so disposedValue is still set
                    ' below.
                    SPI_AssertNotify(ex)

                Finally
                    cSPI.SPIExit(EntryPoint)

                End Try

            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
