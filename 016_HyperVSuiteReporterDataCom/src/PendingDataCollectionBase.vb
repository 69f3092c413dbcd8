' TEMPORARY, until 018's DataCollectionBase has "Public Property mstrVMName As String" (the VM of
' a single-VM collection, beside mstrHostName); remove this file then.
Partial Class VMDVDDriveInfo : Protected mstrVMName As String : End Class
Partial Class VMHardDiskInfo : Protected mstrVMName As String : End Class
Partial Class VMIntegerationServicesInfo : Protected mstrVMName As String : End Class
Partial Class VMMemoryStatusInfo : Protected mstrVMName As String : End Class
Partial Class VMNetworkingStatusInfo : Protected mstrVMName As String : End Class
Partial Class VMProcessorInfo : Protected mstrVMName As String : End Class
Partial Class VMSettingsInfo : Protected mstrVMName As String : End Class
Partial Class VMSnapshotsInfo : Protected mstrVMName As String : End Class
Partial Class VMStatusCollector : Protected mstrVMName As String : End Class
