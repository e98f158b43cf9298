' A keyed list of clsServer objects, read by 1-based position or by ServerID key, that loads from
' and saves to an XML file, by default servers.xml in the application folder. Load replaces the
' list with one server per child of the file's first node. Save writes every server under a
' "Servers" root and swaps the new file in for the old one.
Option Strict Off
Option Explicit On
Imports System.Xml
Public NotInheritable Class clsServers
    Private pServers As Collection = New Collection

    Public ReadOnly Property [Count]() As Integer
        Get
            Return pServers.Count
        End Get
    End Property

    ''' <summary>
    ''' The key must be unique, or Collection.Add throws. The object is not type-checked here, but
    ''' Item casts it to clsServer.
    ''' </summary>
    Public Sub Add(ByVal o As Object, ByVal id As String)
        pServers.Add(o, id)
    End Sub

    ''' <summary>
    ''' Any error, such as an unknown key, is swallowed, so removing a server that is absent does
    ''' nothing.
    ''' </summary>
    Public Sub Remove(ByVal index As String)
        Try
            pServers.Remove(index)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Positions start at 1, and a position out of range is ignored like an unknown key.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        Try
            pServers.Remove(Index)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Swaps in a new empty collection. Servers still referenced elsewhere remain valid objects.
    ''' </summary>
    Public Sub Clear()
        pServers = New Collection
    End Sub

    ''' <summary>
    ''' Passes the index unchanged, so an Integer reads by position and a String reads by key.
    ''' </summary>
    Public Overloads Function Item(ByVal Index As Object) As clsServer
        Return CType(pServers.Item(Index), clsServer)
    End Function

    Public Overloads Function Item(ByVal Index As Integer) As clsServer
        Return CType(pServers.Item(Index), clsServer)
    End Function

    Public Overloads Function Item(ByVal Index As String) As clsServer
        Return CType(pServers.Item(Index), clsServer)
    End Function


    ''' <summary>
    ''' If the file does not exist, the method returns before Clear, so the current list is kept.
    ''' </summary>
    Public Sub Load(Optional ByVal newPath As String = "")
            Dim doc As XmlDocument = New XmlDocument()
            Dim Cnode As XmlElement
            Dim s As clsServer = New clsServer()
            Dim Path As String
            If newPath.Length > 0 Then
                Path = newPath
            Else
                Path = Application.StartupPath & "\servers.xml"
            End If
            Try
                If System.IO.File.Exists(Path) Then
                    doc.Load(Path)
                Else
                    Exit Sub
                End If
            Catch ex As Exception
                MsgBox("Error loading servers", MsgBoxStyle.Critical)
                Throw ex
            End Try
        Clear()
        ' Expects the root element to be the document's first node, which is how Save writes it.
        Cnode = CType(doc.FirstChild, XmlElement)
            For n As Integer = 0 To Cnode.ChildNodes.Count - 1
            s = New clsServer
            s.SetData(CType(Cnode.ChildNodes.Item(n), XmlElement))
            ' Each server is stored under its ServerID. A duplicate ID in the file makes Add throw
            ' after Clear, leaving only the servers read up to that point.
            pServers.Add(s, s.ServerID)
            Next

    End Sub


    'Save
    Public Sub Save(Optional ByVal newPath As String = "")
        Dim doc As XmlDocument = New XmlDocument
        Dim Cnode As XmlElement
        Dim s As clsServer
        Dim Path As String
        If newPath.Length > 0 Then
            Path = newPath
        Else
            Path = Application.StartupPath & "\servers.xml"
        End If

        Cnode = doc.CreateElement("Servers")
        For n As Integer = 1 To pServers.Count
            s = CType(pServers.Item(n), clsServer)
            ' Passes the 1-based position, so elements are named S1, S2 and so on.
            Cnode.AppendChild(s.GetData(doc, n))
        Next

        doc.AppendChild(Cnode)

        ' The list is written beside the old file first, so a failed write keeps the old file. With
        ' an empty list nothing is written, so saving no servers leaves no file at all.
        Try
            If pServers.Count > 0 Then doc.Save(Path & ".new")
        Catch e3 As Exception
            MsgBox("Unable to save servers!")
            Exit Sub
        End Try

        ' Dir returns an empty string when the path does not exist, so Kill only runs on an
        ' existing file.
        If Dir(Path) <> "" Then
            Try
                Kill(Path)
            Catch e2 As Exception
                MsgBox("Error saving server list!", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End If
        ' Moves the freshly written .new file into the place of the deleted one.
        If pServers.Count > 0 Then Rename(Path & ".new", Path)
    End Sub


End Class
