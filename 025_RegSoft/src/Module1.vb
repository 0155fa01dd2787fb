''' <summary>
''' Imports the native ReadPhysicalDrive function from reg.dll; RegManager uses its string result as
''' the machine's hardware code.
''' </summary>
Module Module1
    Public Declare Function ReadPhysicalDrive Lib "reg.dll" () As String

End Module
