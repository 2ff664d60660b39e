' Wraps a remote gazetteer web service and manages the security token that its calls need. Methods
' taking credentials first discard the cached token if the username or password changed.
' CheckSecurityToken then obtains a fresh token when none is held or the stored expiry has passed.
' The data calls send the token to the service. If the reply says the token is invalid, they log
' in again and retry once. If the login service URL is empty, the "NOTREQUIRED" token is used
' instead, valid for 100 years, and "FAILED" marks a rejected login.
Imports System.XML
Public Class GazopsServiceInformation
    
    Private mService As gazopsweb.GazopsService
    Private mUserName As String
    Private mPassword As String
    ''' <summary>
    ''' Holds either the token returned by Login, "" after a credential change, "NOTREQUIRED" when
    ''' the service has no login URL, or "FAILED" when login was rejected.
    ''' </summary>
    Private mSecurityToken As String
    Private mbSecurityInitialised As Boolean
    Private mLoginService As gazopslogin.ZALLETIALogin
    ''' <summary>
    ''' Local expiry of the current token, compared with Now() in CheckSecurityToken.
    ''' </summary>
    Private mExpiresDate As Date


    Sub New(ByVal ServiceURL As String)
        mService = New gazopsweb.GazopsService()
        mService.Url = ServiceURL

        mbSecurityInitialised = False
    End Sub

    ''' <summary>
    ''' Builds an instance from an already established session, so that a token obtained elsewhere
    ''' is reused without logging in again.
    ''' </summary>
    Friend Sub New(ByVal gweb As gazopsweb.GazopsService, ByVal sSecurityToken As String, ByVal SecurityExpires As Date, ByVal username As String, ByVal password As String, ByVal binitialised As Boolean)
        mService = gweb
        mUserName = username
        mPassword = password
        mExpiresDate = SecurityExpires
        mSecurityToken = sSecurityToken
        mbSecurityInitialised = binitialised
    End Sub

    ''' <summary>
    ''' Packs the expiry date and token as date text, then "GZTOKEN:", then the token. The setter
    ''' splits on the same marker and parses the date with CDate. Both directions use the current
    ''' culture's date format. The setter ignores blank values and values lacking the marker.
    ''' </summary>
    Private Property SecurityToken() As String
        Get
            SecurityToken = mExpiresDate & "GZTOKEN:" & mSecurityToken
        End Get
        Set(ByVal Value As String)
            If Trim(Value) = "" Then
                Exit Property
            End If
            If InStr(Value, "GZTOKEN") <= 0 Then
                'we have the wrong kind of token - so exit
                Exit Property
            End If
            Dim sParts() As String
            sParts = Split(Value, "GZTOKEN:")
            mExpiresDate = CDate(sParts(0))
            mSecurityToken = sParts(1)
            mbSecurityInitialised = True
        End Set
    End Property

    Public Function ListGazetteers() As Xml.XmlDocument
        Dim x As Xml.XmlDocument
        x = New Xml.XmlDocument
        x.LoadXml(mService.ListGazetteers)
        ListGazetteers = x
    End Function

    Public Function LoginServiceURL() As String
        LoginServiceURL = mService.LoginServiceURL()
    End Function

    Public Function SubscriptionInformationURL() As String
        SubscriptionInformationURL = mService.SubscriptionInformationURL()
    End Function

    ''' <summary>
    ''' Passes the packed token to the client only once a token has been obtained, so the client can
    ''' reuse it.
    ''' </summary>
    Public Function GetNamedGazetteer(ByVal gazid As String, ByVal username As String, ByVal password As String) As GazopsCore.GazopsClient
        Dim g As GazopsClient
        g = New GazopsClient(mService.Url, gazid, username, password)
        If mbSecurityInitialised Then
            g.SecurityToken = SecurityToken
        End If
        GetNamedGazetteer = g
    End Function

    Public Function GetServiceRestriction(ByVal gazid As String, ByVal username As String, ByVal password As String) As Xml.XmlDocument
        ' A change of either credential clears the cached token and forces a fresh login below.
        ' This also drops a cached "NOTREQUIRED", so the login URL is checked again.
        If username <> mUserName Or password <> mPassword Then
            mSecurityToken = ""
            mUserName = username
            mPassword = password
            mbSecurityInitialised = False
        End If
        CheckSecurityToken()
        ' On a rejected login, builds a reply shaped like the service's own error, so callers
        ' handle both cases the same way.
        If mSecurityToken = "FAILED" Then
            Dim x As Xml.XmlDocument
            x = New Xml.XmlDocument
            x.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
            GetServiceRestriction = x
            Exit Function
        Else
            Dim x As Xml.XmlDocument
            x = New Xml.XmlDocument
            x.LoadXml(mService.GetServiceRestriction(gazid, mSecurityToken))
            Dim xResult As XmlNode
            xResult = x.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT")
            ' The service may reject a token that has not yet expired locally. The method logs in
            ' again and retries once. If that login fails, the original error reply is returned.
            If xResult.InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    x.LoadXml(mService.GetServiceRestriction(gazid, mSecurityToken))
                End If
            End If
            GetServiceRestriction = x
            Exit Function
        End If
    End Function

    Public Function DriverCapabilities(ByVal gazid As String, ByVal username As String, ByVal password As String) As Xml.XmlDocument
        ' Uses the same credential reset, token check and single retry as GetServiceRestriction.
        If username <> mUserName Or password <> mPassword Then
            mSecurityToken = ""
            mUserName = username
            mPassword = password
            mbSecurityInitialised = False
        End If
        CheckSecurityToken()
        If mSecurityToken = "FAILED" Then
            Dim x As Xml.XmlDocument
            x = New Xml.XmlDocument
            x.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
            DriverCapabilities = x
            Exit Function
        Else
            Dim x As Xml.XmlDocument
            x = New Xml.XmlDocument
            x.LoadXml(mService.DriverCapabilities(gazid, mSecurityToken))
            Dim xResult As XmlNode
            xResult = x.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT")
            If xResult.InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    x.LoadXml(mService.DriverCapabilities(gazid, mSecurityToken))
                End If
            End If
            DriverCapabilities = x
            Exit Function
        End If
    End Function

    Private Sub CheckSecurityToken()
        If Not mbSecurityInitialised Then
            GetSecurityToken()
            Exit Sub
        End If
        ' A token past its expiry is refreshed before any call uses it.
        If mExpiresDate < Now() Then
            mbSecurityInitialised = False
            GetSecurityToken()
            Exit Sub
        End If

    End Sub

    Private Sub GetSecurityToken()
        mbSecurityInitialised = True
        ' The login service is created only on first use. An empty login URL means no login is
        ' needed, so "NOTREQUIRED" is stored and no login is attempted. Later calls take the Else
        ' branch and renew that 100-year expiry.
        If mLoginService Is Nothing And mSecurityToken <> "NOTREQUIRED" Then
            mLoginService = New gazopslogin.ZALLETIALogin
            Dim sl As String
            sl = mService.LoginServiceURL
            If sl = "" Then
                mSecurityToken = "NOTREQUIRED"
                mLoginService = Nothing
                mExpiresDate = Now()
                mExpiresDate = mExpiresDate.AddYears(100) 'never expires
                Exit Sub
            End If
            mLoginService.Url = sl
        Else
            If mSecurityToken = "NOTREQUIRED" Then
                mSecurityToken = "NOTREQUIRED"
                mLoginService = Nothing
                mExpiresDate = Now()
                mExpiresDate = mExpiresDate.AddYears(100) 'never expires
                Exit Sub
            End If
        End If
        ' The first colon-separated field of the returned token is its lifetime in minutes. For
        ' example, "30:..." makes it expire 30 minutes from now. On "FAILED", the expiry is left
        ' unchanged.
        mSecurityToken = mLoginService.Login(mUserName, mPassword)
        If mSecurityToken <> "FAILED" Then
            mExpiresDate = Now()
            Dim re() As String
            re = Split(mSecurityToken, ":")
            mExpiresDate = mExpiresDate.AddMinutes(CInt(re(0)))
        End If
    End Sub

    Public Function CheckLogin(ByVal username As String, ByVal password As String) As Boolean
        If username <> mUserName Or password <> mPassword Then
            mSecurityToken = ""
            mUserName = username
            mPassword = password
            mbSecurityInitialised = False
        End If

        CheckSecurityToken()
        ' Only "FAILED" counts as a bad login, so "NOTREQUIRED" returns True.
        If mSecurityToken = "FAILED" Then
            CheckLogin = False
        Else
            CheckLogin = True
        End If
    End Function
End Class
