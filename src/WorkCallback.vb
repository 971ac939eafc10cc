''' <summary>
''' A parameterless piece of work, such as STFileList's timer callback.
''' </summary>
Public Delegate Sub WorkCallback()
