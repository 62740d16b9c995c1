Imports System
Imports System.Data
Imports System.Configuration
Imports SAP.Middleware.Connector

''' <summary>
''' Supplies SAP .NET Connector destination settings from the application's appSettings, rereading
''' them on every GetParameters call rather than caching them.
''' </summary>
Public Class SAPSystemConnect
    Implements SAP.Middleware.Connector.IDestinationConfiguration

    Event ConfigurationChanged As RfcDestinationManager.ConfigurationChangeHandler Implements IDestinationConfiguration.ConfigurationChanged
    Public Function GetParameters(destinationName As String) As RfcConfigParameters Implements IDestinationConfiguration.GetParameters
        Dim AppServerHost As String

        ' AppSettingsReader.GetValue throws when a key is missing, so every key read below must
        ' exist in config, even for calls that end up returning no parameters.
        Dim oAppReader As New System.Configuration.AppSettingsReader
        AppServerHost = oAppReader.GetValue("AppServerHost", GetType(System.String))

        Dim Client, Password, SAPRouter, User, SystemNumber, SystemID As String
        SystemID = oAppReader.GetValue("SystemID", GetType(System.String))
        SystemNumber = oAppReader.GetValue("SystemNumber", GetType(System.String))
        Client = oAppReader.GetValue("Client", GetType(System.String))
        User = oAppReader.GetValue("User", GetType(System.String))
        Password = oAppReader.GetValue("Password", GetType(System.String))
        SAPRouter = oAppReader.GetValue("SAPRouter", GetType(System.String))

        Dim oParams As New RfcConfigParameters
        ' The configured DestinationName is read again inside the Case, so only a name equal to it
        ' gets settings; any other name falls to Case Else and gets an empty RfcConfigParameters.
        Select Case destinationName
            Case oAppReader.GetValue("DestinationName", GetType(System.String))
                oParams.Add(RfcConfigParameters.AppServerHost, AppServerHost)
                oParams.Add(RfcConfigParameters.SystemNumber, SystemNumber)
                oParams.Add(RfcConfigParameters.SystemID, SystemID)
                oParams.Add(RfcConfigParameters.User, User)
                oParams.Add(RfcConfigParameters.Password, Password)
                oParams.Add(RfcConfigParameters.Client, Client)
                ' Language and the pool sizes (5 pooled, at most 10) plus the idle timeout are
                ' fixed here and cannot be changed through config.
                oParams.Add(RfcConfigParameters.Language, "EN")
                oParams.Add(RfcConfigParameters.PoolSize, "5")
                oParams.Add(RfcConfigParameters.MaxPoolSize, "10")
                oParams.Add(RfcConfigParameters.IdleTimeout, "600")
            Case Else
        End Select
        Return oParams
    End Function
    ''' <summary>
    ''' Returning False tells the connector that ConfigurationChanged is never raised, so settings
    ''' edited at run time reach only later GetParameters calls.
    ''' </summary>
    Public Function ChangeEventsSupported() As Boolean Implements IDestinationConfiguration.ChangeEventsSupported
        Return False
    End Function
End Class
