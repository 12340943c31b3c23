' Returns the total size in bytes of all files in strDirectory and its subfolders, as a string.
' Valid VBScript that also compiles as Visual Basic: no object is assigned, so no Set is needed.
Function GetDirectorySizeString(strDirectory)
    GetDirectorySizeString = CStr(CreateObject("Scripting.FileSystemObject").GetFolder(strDirectory).Size)
End Function
