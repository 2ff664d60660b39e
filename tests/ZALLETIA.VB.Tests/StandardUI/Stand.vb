Imports System.Xml
Imports GazOpsStubs

''' <summary>The gazetteer configurations the tests show dialogs for, over the GazOps stand-ins.</summary>
Friend Module Stand

    ''' <summary>The GAZETTEER XML of the local driver stand-in, deployed where 008 looks for drivers.</summary>
    Friend Function LocalConfig() As XmlDocument
        Dim config As New XmlDocument
        config.LoadXml("<GAZETTEER><GAZ_NAME>ZX Local Gazetteer</GAZ_NAME><ASSEMBLY_NAME>GazOpsLocalDriver.dll</ASSEMBLY_NAME><ASSEMBLY_FOLDER/><TYPE_NAME>GazOpsStubs.LocalGazetteerEngine</TYPE_NAME><GAZ_LOCALNAME>ZX Local</GAZ_LOCALNAME><CONFIG/><LINKED_SERVICE>FALSE</LINKED_SERVICE></GAZETTEER>")
        config.SelectSingleNode("//ASSEMBLY_FOLDER").InnerText = LocalGazetteerPublisher.Deploy()
        Return config
    End Function

    Friend Function ServiceConfig(ByVal url As String, ByVal gazId As String, Optional ByVal user As String = "surveyor", Optional ByVal password As String = "ordnance") As XmlDocument
        Dim config As New XmlDocument
        config.LoadXml("<GAZETTEER><GAZ_NAME/><GAZ_LOCALNAME/><LINKED_SERVICE>TRUE</LINKED_SERVICE><SERVICE_URL/><SERVICE_GAZ_ID/><SERVICE_USERNAME/><SERVICE_PASSWORD/></GAZETTEER>")
        config.SelectSingleNode("//SERVICE_URL").InnerText = url
        config.SelectSingleNode("//SERVICE_GAZ_ID").InnerText = gazId
        config.SelectSingleNode("//SERVICE_USERNAME").InnerText = user
        config.SelectSingleNode("//SERVICE_PASSWORD").InnerText = password
        Return config
    End Function

    ''' <summary>Shows the example's dialog over that configuration while the steps play the user.</summary>
    Friend Function Show(ByVal steps As UserSteps, ByVal config As XmlDocument, ByVal dialog As String, Optional ByVal text As String = "") As Object
        Return steps.Run(Function() GazDialogs.GazDialogs.Run(config, dialog, text))
    End Function

End Module
