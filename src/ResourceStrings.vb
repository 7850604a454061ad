' The program's string table: StringTable.resources beside TeldeDex.exe, one string a number.
Public Module ResourceStrings
    Public ReadOnly StringTable As Resources.ResourceManager = Resources.ResourceManager.CreateFileBasedResourceManager("StringTable", My.Application.Info.DirectoryPath, Nothing)
End Module
