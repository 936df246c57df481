Imports System.IO
''' <summary>
''' Holds the values shared across the plugin: the connection string and the current user's number,
''' both set by Show and read by DB and FrmData.
''' </summary>
Module Globals
    Public ConnectionFilename As String
    Public sConnectionstring As String
    Public Mitarbeiternr As Integer


    ''' <summary>
    ''' Returns the directory of the entry assembly with a trailing backslash, ready for a file name
    ''' to be appended.
    ''' </summary>
    Public Function ApplicationPath() As String
        ApplicationPath = Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"
    End Function
End Module
