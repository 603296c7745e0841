' Added by the worker helper (009): the worker handles a change of an agent's DelayFileCopies
' (ComServiceItem.DelayFileCopies) through this event of the set.
Partial Public Class ComServiceSet
    Public Event DelayFileCopiesChanged(ByVal ComService As ComServiceItem)
End Class
