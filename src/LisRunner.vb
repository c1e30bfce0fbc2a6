''' <summary>
''' One runner of the logistics (LIS) spread in ProcessingClass: it carries lisPoints from its hub
''' along the roads of hex (x, y) in direction (0 to 5, -1 for the hub before its first split),
''' splitting where roads fork. apUsed counts the action points spent on its way, extensionAllowed
''' and extensionUsed the logistical bonus it may add to its range, reFocusCount how often it was
''' refocused, branchCount how deep it is branched. originRunner lists the runner numbers of its
''' line (its ancestors and itself). A Structure, so a ReDim of the runner array gives usable
''' slots at once.
''' </summary>
Public Structure LisRunner
    Public x As Integer
    Public y As Integer
    Public direction As Integer
    Public lisPoints As Integer
    Public apUsed As Integer
    Public extensionAllowed As Integer
    Public extensionUsed As Integer
    Public reFocusCount As Integer
    Public branchCount As Integer
    Public active As Boolean
    Public awaitingSplit As Boolean
    Public splitJustDone As Boolean
    Public isPull As Boolean
    Public originRunner As SimpleList
End Structure
