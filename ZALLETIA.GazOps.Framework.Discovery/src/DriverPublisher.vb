' Defines the abstract base each driver assembly subclasses to build a GazopsClient from an XML
' configuration and a CacheEngine. Subclasses supply the driver type, name, description,
' validation text and configuration document. The one-argument InstantiateDriver hands the stored
' configuration to the two-argument overload. Helpers write and read PROPERTY elements nested in
' named PROPERTY_GROUP elements.
Imports ZALLETIA.GazOps.Framework.GazopsCore
Imports System.Xml

Public MustInherit Class DriverPublisher
    Public MustOverride Function InstantiateDriver(ByVal driverConfig As XmlDocument, ByVal oCacheEngine As CacheEngine) As GazopsClient
    Public Overridable Function InstantiateDriver(ByVal oCacheEngine As CacheEngine) As GazopsClient
        ' Passes whatever the derived XMLConfiguration returns at call time.
        Return InstantiateDriver(XMLConfiguration, oCacheEngine)
    End Function
    <System.ComponentModel.Browsable(False), System.ComponentModel.DefaultValue(False)> _
    Public Overridable ReadOnly Property DriverTypeName() As String
        Get
            ' For a nested type this gives Namespace.Inner, not the FullName form
            ' Namespace.Outer+Inner.
            Return DriverType.Namespace + "." + DriverType.Name
        End Get
    End Property
    <System.ComponentModel.Browsable(False), System.ComponentModel.DefaultValue(False)> _
    Public Overridable ReadOnly Property AssemblyPath() As String
        Get
            Return DriverType.Assembly.Location
        End Get
    End Property
    Protected Function SafeGetPropertyValue(ByVal grp As String, ByVal prp As String, ByVal dom As XmlDocument, ByVal defaultv As String) As String
        ' Takes the first match in document order. A missing node returns defaultv, while an empty
        ' element returns an empty string.
        Dim oNode As XmlNode = dom.SelectSingleNode("//PROPERTY_GROUP[@name='" & grp & "']/PROPERTY[@name='" & prp & "']")
        If oNode Is Nothing Then Return defaultv Else Return oNode.InnerText
    End Function
    Protected Sub AddProperty(ByVal oWriter As System.Xml.XmlTextWriter, ByVal propname As String, ByVal propvalue As String)
        ' Produces the element shape SafeGetPropertyValue reads back when it sits inside a
        ' PROPERTY_GROUP.
        oWriter.WriteStartElement("PROPERTY")
        oWriter.WriteAttributeString("name", propname)
        oWriter.WriteString(propvalue)
        oWriter.WriteEndElement()
    End Sub

    <System.ComponentModel.Browsable(False), System.ComponentModel.DefaultValue(False)> _
    Public MustOverride ReadOnly Property DriverType() As System.Type
    Public MustOverride ReadOnly Property DriverName() As String
    Public MustOverride Property XMLConfiguration() As System.Xml.XmlDocument
    Public MustOverride ReadOnly Property ConfigurationValidate() As String
    Public MustOverride ReadOnly Property Description() As String
End Class
