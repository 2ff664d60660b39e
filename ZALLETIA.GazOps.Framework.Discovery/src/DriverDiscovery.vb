Imports System.Reflection
Imports ZALLETIA.GazOps.Framework.GazopsCore

''' <summary>
''' A read-only record of one discovered publisher. Only this assembly creates them.
''' </summary>
Public Class DriverListItem
    Private mAssembly As String
    Private mType As String
    Private msHuman As String
    Private msDesc As String
    Friend Sub New(ByVal oType As String, ByVal oAssembly As String, ByVal msName As String, ByVal sDesc As String)
        mType = oType
        mAssembly = oAssembly
        msHuman = msName
        msDesc = sDesc
    End Sub
    Public ReadOnly Property AssemblyPath() As String
        Get
            Return mAssembly
        End Get
    End Property
    Public ReadOnly Property TypeName() As String
        Get
            Return mType
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return msHuman
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return msDesc
        End Get
    End Property
End Class
Public Class DriverList
    Inherits CollectionBase
    Friend Sub New()
        MyBase.New()
    End Sub
    Public Function Item(ByVal index As Integer) As DriverListItem
        Return CType(List(index), DriverListItem)
    End Function
    Friend Sub AddDriverItem(ByVal ditm As DriverListItem)
        List.Add(ditm)
    End Sub
End Class

Public Class DriverDiscovery

    ''' <summary>
    ''' Never returns Nothing. A missing Drivers folder gives an empty list.
    ''' </summary>
    Public Shared Function ListInstalledGazopsDrivers() As DriverList
        Dim oDriverlist As New DriverList()

        'We search one level below the Drivers folder under CommonProgramFiles.
        '<CommonProgramFiles>\ZALLETIA\GAZOPS2\Drivers\<folder>\*.dll
        Try
            Dim sFolderPath As String
            Dim sDriverPath As String
            Dim sDrvFolder As String
            sFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
            sFolderPath = IO.Path.Combine(sFolderPath, "ZALLETIA\GAZOPS2\Drivers")
            If IO.Directory.Exists(sFolderPath) Then
                For Each sDrvFolder In IO.Directory.GetDirectories(sFolderPath)
                    For Each sDriverPath In IO.Directory.GetFiles(sDrvFolder, "*.dll")
                        Debug.WriteLine(sDriverPath)
                        AddDriverTypeIfThere(sDriverPath, oDriverlist)
                    Next
                Next
            End If

        Catch ex As Exception
            ' Drivers found before the exception are kept, but the rest of the scan is
            ' abandoned.
            Debug.WriteLine(ex.Message + vbCrLf + ex.StackTrace)
            If Not oDriverlist Is Nothing Then
                Return oDriverlist
            Else
                Return New DriverList
            End If
        End Try

        Return oDriverlist

    End Function

    ''' <summary>
    ''' Exceptions from loading propagate here, unlike during discovery. An unknown type name
    ''' gives Nothing, and a type that is not a DriverPublisher throws InvalidCastException.
    ''' </summary>
    Public Shared Function GetDriverPublisher(ByVal typename As String, ByVal assemblyfilepath As String) As DriverPublisher
        ' here we load the .dll and instantiate the publisher from its type name.

        Dim oAssembly As Assembly = System.Reflection.Assembly.LoadFrom(assemblyfilepath)
        Return CType(oAssembly.CreateInstance(typename), DriverPublisher)
    End Function


    'We expect each DLL to define a new type that implements DriverPublisher().
    'Therefore, try to load each DLL, scan its assembly for a type implementing DriverPublisher. Then
    'instantiate a DrivePublisher() for that type . If successful, then add that to DriverList().
    Private Shared Sub AddDriverTypeIfThere(ByVal filepath As String, ByVal dlist As DriverList)
        Dim oDrivPub As DriverPublisher
        Dim oDriverListItem As DriverListItem
        Dim oAssembly As Assembly
        ' Upper-casing makes the exclusion list case-insensitive.
        Dim sName As String = UCase(Trim(System.IO.Path.GetFileName(filepath)))

        Select Case sName
            Case "GAZOPSCORE.DLL", "GAZOPSBASE.DLL", "GAZOPSUI.DLL"
                'We are not interested in looking for drivers in the core libraries!
                Exit Sub
            Case "GAZOPSINVOCATION.DLL", "GAZTHUNK.DLL"
                'Also ignore these.
                Exit Sub
        End Select

        Try
            ' This also catches non-.NET DLLs (BadImageFormatException), so native libraries
            ' in a driver folder are skipped.
            oAssembly = System.Reflection.Assembly.LoadFrom(filepath)
        Catch ex As Exception
            'Ignore this assembly, don't throw.
            Return
        End Try

        'Scan for implementations of DriverPublisher in the
        'newly loaded assembly. Proceed beyond this point only if we get something
        'and it implements DriverPublisher.
        Dim oType As System.Type

        ' Exceptions from GetTypes, from CreateInstance or from the publisher's properties are
        ' not caught here. They end the whole scan in ListInstalledGazopsDrivers.
        For Each oType In oAssembly.GetTypes
            If oType.FullName <> GetType(DriverPublisher).FullName Then
                If oType.IsSubclassOf(GetType(DriverPublisher)) AndAlso Not oType.IsAbstract Then
                    oDrivPub = CType(oAssembly.CreateInstance(oType.FullName), DriverPublisher)
                    ' Each publisher type gets its own item, so one DLL can add several. The
                    ' stored file path is what GetDriverPublisher later loads.
                    oDriverListItem = New DriverListItem(oType.FullName, filepath, oDrivPub.DriverName, oDrivPub.Description)
                    dlist.AddDriverItem(oDriverListItem)
                End If
            End If
        Next
    End Sub

End Class
