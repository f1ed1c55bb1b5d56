Imports System.IO
Imports interop.pixieengine
Imports Xunit

' The modules keep their state in globals, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the library as the TCL does: BP.CallBack = a PortClass on a new data folder and a scripted
''' terminal; the globals that the tests rest on are set afresh.
''' </summary>
Public Class Harness
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("pxdata").FullName
    Public ReadOnly Output As New StringWriter
    Public ReadOnly Port As PortClass
    Public ReadOnly Program As New PxEngDot1.BP

    Public Sub New(Optional sInput As String = "", Optional sDataStore As String = "MV1")
        Port = New PortClass(Folder, New StringReader(sInput), Output)
        Program.CallBack = Port
        PxEngDot1.gsDataStore = sDataStore
        PxEngDot1.gsCacheID = ""
        PxEngDot1.gsMockInput = ""
        PxEngDot1.gbWebBatch = False
        PxEngDot1.gbPhantom = False
        PxEngDot1.gbDebugLog = False
    End Sub

    ''' <summary>Writes item sId of file sFile, one attribute a line.</summary>
    Public Sub Put(sFile As String, sId As String, ParamArray aAttributes() As String)
        Directory.CreateDirectory(Path.Combine(Folder, sFile))
        File.WriteAllLines(Path.Combine(Folder, sFile, sId), aAttributes)
    End Sub
End Class
