' Stores per-user data as files under the roaming ApplicationData folder, at
' GazOps\<application>\<name>. UserSafe reads and writes plain text there, and URLHistory keeps a
' most-recent-first list of URL strings that it saves and loads as a small XML document. Both save
' paths follow the same order: delete any existing file, create the two folder levels if they are
' missing, then write. Every file operation catches and discards its exceptions, so a failure
' shows up only as an empty string, a Nothing history, or a file that was not written.
Imports System.IO
Public Class UserSafe
   Public Function LoadUserData(ByVal token As String, ByVal applicationName As String) As String
      Try

         ' The path combines the application name and the token with backslashes, so the token
         ' names one file inside that application's folder. A missing file gives "", which is the
         ' same result a read error gives.
         If Not System.IO.File.Exists( _
         System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & applicationName & "\" & token)) Then
            Return ""
         End If


         Dim strdata As String
         ' The whole file is read as text in one call; the Using block closes the reader even if
         ' the read fails.
         Using s As System.IO.StreamReader = File.OpenText(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & applicationName & "\" & token))
            strdata = s.ReadToEnd
         End Using

         Return strdata
      Catch ex As Exception
         'eat exception
         Return ""

      End Try
   End Function


   ''' <summary>
   ''' Any failure, including a bad character in the token or application name, is discarded
   ''' silently, so the caller cannot tell whether the data was saved.
   ''' </summary>
   Public Sub SaveUserData(ByVal token As String, ByVal applicationname As String, ByVal thedata As String)
      Try

         If System.IO.File.Exists( _
         System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & applicationname & "\" & token)) Then

            'Need to check whether the file exists, because in Intranet Web Folder view, invoking
            'delete any file and a folder gets a uncontrollable dialog.
            System.IO.File.Delete( _
          System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & applicationname & "\" & token))

         End If

         'check the directory exists
         CreateApplicationDataFolderIfNotThere(applicationname)

            ' CreateText would truncate an existing file anyway, but by this point the earlier
            ' delete has already removed it.
            Using s As System.IO.StreamWriter = System.IO.File.CreateText( _
         System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & applicationname & "\" & token))
        s.Write(thedata)
        End Using
    Catch ex As Exception
        'eat it
    End Try
    End Sub


    ''' <summary>
    ''' Creates the GazOps folder first and then the application folder inside it, so the file
    ''' writes in SaveUserData find their directory in place.
    ''' </summary>
    Private Shared Sub CreateApplicationDataFolderIfNotThere(ByVal theapplication As String)
        Try
            If Not IO.Directory.Exists( _
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps")) Then

                IO.Directory.CreateDirectory( _
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps"))

            End If


            If Not IO.Directory.Exists( _
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication)) Then

                IO.Directory.CreateDirectory( _
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication))

            End If
        Catch ex As Exception
            'eat it
        End Try
    End Sub

End Class


''' <summary>
''' Holds URL strings with the newest at index 0, using the untyped List from CollectionBase.
''' </summary>
<Serializable()> _
Public Class URLHistory
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Picks up every URL element anywhere in the document, in document order, so a file written by
    ''' ListAsXMLDocument comes back in the same order; no size cap is applied here.
    ''' </summary>
    Private Sub New(ByVal urlxml As System.Xml.XmlDocument)
        MyBase.New()

        Dim itm As Xml.XmlNode
        For Each itm In urlxml.SelectNodes("//URL")
            List.Add(itm.InnerText)
        Next
    End Sub


    Public Sub AddOrPromote(ByVal newURL As String)
        ' Contains and Remove compare by string equality, so only an exact, case-sensitive match
        ' is promoted instead of being added again.
        If List.Contains(newURL) Then
            List.Remove(newURL)
            List.Insert(0, newURL)
        Else
            List.Insert(0, newURL)
        End If

        ' Worked example: with 9 entries, adding a new URL makes 10, the count check passes, and
        ' index 9 is dropped, leaving 9. The list therefore settles at nine entries.
        If List.Count >= 10 Then List.RemoveAt(9)

    End Sub


    Public Default Readonly Property Item(ByVal index As Int32) As String
        Get
            ' An index outside 0 to Count-1 throws from the underlying list.
            Return CType(List(index), String)
        End Get
    End Property


    Private Shared Function ListAsXMLDocument(ByVal thelist As URLHistory) As System.Xml.XmlDocument
        Dim thexml As New System.Xml.XmlDocument
        ' The root is URL_LIST with one URL child per entry, which is the shape the private
        ' constructor reads back.
        thexml.LoadXml("<URL_LIST/>")

        Dim str As String
        For Each str In thelist
            Dim oneElem As Xml.XmlNode = thexml.CreateElement("URL")
            oneElem.InnerText = str
            thexml.DocumentElement.AppendChild(oneElem)
        Next
        Return thexml

    End Function

    ''' <summary>
    ''' Returns Nothing both when the file is missing and when it is not valid XML, so callers must
    ''' check for Nothing, not for an empty list.
    ''' </summary>
    Public Shared Function LoadURLHistory(ByVal thename As String, ByVal theApplication As String) As URLHistory

        'Returns Nothing on error
        Try
            If Not System.IO.File.Exists( _
            System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theApplication & "\" & thename)) Then
                Return Nothing
            End If

            Dim urlxml As New System.Xml.XmlDocument
            urlxml.Load(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theApplication & "\" & thename))
            Return New URLHistory(urlxml)
        Catch ex As Exception
            'eat exception
            Return Nothing

        End Try
    End Function

    Public Shared Sub SaveURLHistory(ByVal ourlhist As URLHistory, ByVal thename As String, ByVal theapplication As String)
        Try
            If System.IO.File.Exists( _
            System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication & "\" & thename)) Then

                'Need to check whether the file exists, because in Intranet Web Folder view, invoking
                'delete any file and a folder gets a uncontrollable dialog.
                System.IO.File.Delete( _
                System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication & "\" & thename))

            End If

            CreateApplicationDataFolderIfNotThere(theapplication)
            ' The XML text is written in one Save call after the folders exist; a Nothing history
            ' fails inside the loop and is swallowed like other errors.
            ListAsXMLDocument(ourlhist).Save( _
            System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication & "\" & thename))
        Catch ex As Exception
            'eat it -URL history isn't that important
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the UserSafe helper; it is repeated here because that one is Private
    ''' to UserSafe.
    ''' </summary>
    Private Shared Sub CreateApplicationDataFolderIfNotThere(ByVal theapplication As String)
        Try
            If Not IO.Directory.Exists( _
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps")) Then

                IO.Directory.CreateDirectory( _
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps"))

            End If


            If Not IO.Directory.Exists( _
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication)) Then

                IO.Directory.CreateDirectory( _
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GazOps\" & theapplication))

            End If
        Catch ex As Exception
            'eat it
        End Try
    End Sub


End Class
