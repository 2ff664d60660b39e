Imports System.Xml
Imports ZALLETIA.GazOps.Desktop.StandardUI
Imports ZALLETIA.GazOps.Framework.GazopsCore

''' <summary>
''' Shows one of the gazetteer dialogs against a gazetteer configuration (the GAZETTEER XML that the
''' configure dialog writes) and prints what it returns:
'''   GazDialogs.exe gazetteer.xml Postcode|Street|Place|Address|LookupPostcode|LookupStreet|
'''                  LookupPlace|LookupAddress|Configure|Manager [search text]
''' </summary>
Public Module GazDialogs

    ''' <summary>
    ''' Main returns 2 for a usage error and 0 once a result has been printed. The search text is
    ''' the optional third argument and defaults to the empty string. A config file that is missing
    ''' or malformed makes XmlDocument.Load throw, so no return code is produced in that case.
    ''' </summary>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: GazDialogs <gazetteer.xml> <dialog> [search text]")
            Return 2
        End If
        Dim config As New XmlDocument
        config.Load(args(0))
        ' Run gives back one of three things: a GazDialogResult, the XmlDocument from Configure or
        ' Manager, or Nothing. Describe turns each of them into text.
        Console.WriteLine(Describe(Run(config, args(1), If(args.Length > 2, args(2), ""))))
        Return 0
    End Function

    ''' <summary>
    ''' Shows the named dialog; returns its GazDialogResult, or the XML that Configure and Manager give back.
    ''' </summary>
    Public Function Run(ByVal config As XmlDocument, ByVal dialog As String, ByVal searchText As String) As Object
        ' The ConfigureTests read the URL history back from urllist.dat under this "GazDialogs"
        ' name.
        Dim dialogs As New StandardDialogs("GazDialogs", "GazDialogs", Nothing, Nothing)
        ' Configure and Manager are handled before any client is built. Configure also accepts a
        ' Nothing config and passes an empty string instead, which is how the ConfigureTests open
        ' it with no configuration.
        Select Case dialog
            Case "Configure"
                Return dialogs.ShowGazetteerConfigureDialog("Gazetteer Properties", If(config Is Nothing, "", config.OuterXml), Nothing)
            Case "Manager"
                Dim list As New XmlDocument
                ' The single GAZETTEER element becomes the only entry of GAZETTEER_LIST, next to
                ' empty CURRENT_GAZ and CURRENT_METHOD elements. Unlike Configure, this branch
                ' needs a non-Nothing config because it reads DocumentElement.
                list.LoadXml("<GAZETTEER_CONFIG><CURRENT_GAZ/><CURRENT_METHOD/><GAZETTEER_LIST>" & config.DocumentElement.OuterXml & "</GAZETTEER_LIST></GAZETTEER_CONFIG>")
                Return dialogs.ShowGazetteerManagerDialog("Gazetteers", list, Nothing)
        End Select
        ' The client is built from the config before the dialog name is matched. An unknown name
        ' therefore reaches the ArgumentException only after the config has been turned into a
        ' client.
        Dim gaz As GazopsClient = StandardDialogs.DesktopGazetteerFromConfigXML(config)
        Select Case dialog
            Case "Postcode" : Return dialogs.ShowPostcodeDialog(gaz, "Find Postcode", Nothing, Nothing)
            Case "Street" : Return dialogs.ShowStreetDialog(gaz, "Find Street", Nothing, 500, Nothing)
            Case "Place" : Return dialogs.ShowPlaceDialog(gaz, "Find Place", Nothing, -1, 0, 500, Nothing)
            Case "Address" : Return dialogs.ShowAddressDialog(gaz, "Find Address", Nothing, Nothing)
            ' Only the Lookup cases receive the search text from the command line. The Show cases
            ' open with an empty search.
            Case "LookupPostcode" : Return dialogs.LookupPostcode(searchText, gaz, Nothing, Nothing)
            Case "LookupStreet" : Return dialogs.LookupStreet("Pick Street", searchText, False, gaz, Nothing, 500, Nothing)
            Case "LookupPlace" : Return dialogs.LookupPlace("Pick Place", searchText, False, gaz, Nothing, -1, 0, 500, Nothing)
            Case "LookupAddress" : Return dialogs.LookupAddress("Pick Address", searchText, False, gaz, Nothing, Nothing)
        End Select
        ' Reached only by names that match neither Select Case block.
        Throw New ArgumentException("Unknown dialog: " & dialog)
    End Function

    ''' <summary>
    ''' The status, formatted address, location, envelope and fields of a result, one a line.
    ''' </summary>
    Public Function Describe(ByVal result As Object) As String
        ' Checks run in order: Nothing, then XmlDocument, then a cast to GazDialogResult. Any
        ' other object type makes the cast throw.
        If result Is Nothing Then Return "Cancelled"
        If TypeOf result Is XmlDocument Then Return CType(result, XmlDocument).OuterXml
        Dim res As GazDialogResult = CType(result, GazDialogResult)
        Dim text As New System.Text.StringBuilder
        text.AppendLine("Status: " & res.ResultCode.ToString())
        If res.ErrorMessage <> "" Then text.AppendLine("Error: " & res.ErrorMessage)
        ' A multi-line address is flattened, so "1 Church Lane" + newline + "Ormbury Green" prints
        ' as "1 Church Lane, Ormbury Green".
        If res.FormattedAddress <> "" Then text.AppendLine("Address: " & Replace(res.FormattedAddress, vbNewLine, ", "))
        If res.Location IsNot Nothing Then text.AppendLine("Location: " & res.Location.Easting & ", " & res.Location.Northing)
        If res.LocationEnvelope IsNot Nothing Then text.AppendLine("Envelope: " & res.LocationEnvelope.CastToString())
        If res.Fields IsNot Nothing Then
            ' Fields are printed by index as "name = value", one per line.
            For i As Integer = 0 To res.Fields.Count - 1
                text.AppendLine(res.Fields.Item(i).FieldName & " = " & res.Fields.Item(i).FieldValue)
            Next
        End If
        ' TrimEnd removes the newline left by the last AppendLine, so Console.WriteLine does not
        ' print a blank line after the result.
        Return text.ToString().TrimEnd()
    End Function

End Module
