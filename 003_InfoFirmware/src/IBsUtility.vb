' Contract for an update file reader that checks the file, exposes its sections, binary content
' and text properties, reports its stored hash, and saves or disposes.
Imports System.IO
Imports System.Collections.Generic
Imports System.Security
Imports Ionic.Zip
Public Interface IBsUtility
    ReadOnly Property Validate As Boolean
    ReadOnly Property Sections As Dictionary(Of Integer, Section)
    ReadOnly Property Binary As Stream
    ReadOnly Property Properties As Dictionary(Of String, String)
    Function SaveAs(ByVal FileName As String) As Object
    ReadOnly Property Hash As String
    Sub dispose()
End Interface
