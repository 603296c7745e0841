Imports System.Collections.Generic
Imports SPIComServiceSetLib
Imports SPIFileIOShared
Imports SPIStdBaseLib

Namespace SyncFilesRoot
Friend Class SchedulerServer
    Friend Property ServiceItem As ComServiceItem
    ''' <summary>
    ''' Created with each server, so it is not Nothing unless reassigned.
    ''' </summary>
    Friend Property StatusNeeds As New PublisherRequest
    Friend Property IsLogReceiver As Boolean
    ''' <summary>
    ''' Begins at SPIBase.DBDateZero rather than the default Date value.
    ''' </summary>
    Friend Property NextConnectAttempt As Date = SPIBase.DBDateZero
    Friend Property StatusChanges As PublisherInfo.StatusChangeFlags

    'what status last sent to server. Sent only if changed or in response to request.
    Friend Property LockStatusSent As New Dictionary(Of Guid, LockStatus)

End Class
End Namespace
