' Stand-in for SAP's .NET Connector 3.0 (namespace SAP.Middleware.Connector), which no registry here
' serves. It holds only the members that VelriNor calls, written from those callers. Destinations are
' built from the parameters of the registered IDestinationConfiguration, and Invoke hands each call
' to StandInSapSystem, the plain stand-in for an SAP system beside this file.

Public Interface IDestinationConfiguration
    Event ConfigurationChanged As RfcDestinationManager.ConfigurationChangeHandler
    Function GetParameters(destinationName As String) As RfcConfigParameters
    Function ChangeEventsSupported() As Boolean
End Interface

Public Class RfcConfigParameters
    Inherits Dictionary(Of String, String)

    Public Const AppServerHost As String = "AppServerHost"
    Public Const SystemNumber As String = "SystemNumber"
    Public Const SystemID As String = "SystemID"
    Public Const User As String = "User"
    Public Const Password As String = "Password"
    Public Const Client As String = "Client"
    Public Const Language As String = "Language"
    Public Const PoolSize As String = "PoolSize"
    Public Const MaxPoolSize As String = "MaxPoolSize"
    Public Const IdleTimeout As String = "IdleTimeout"
End Class

Public NotInheritable Class RfcDestinationManager
    Public Delegate Sub ConfigurationChangeHandler(destinationName As String, args As EventArgs)

    Private Shared configuration As IDestinationConfiguration

    ''' <summary>
    ''' A later call replaces the registered configuration here, and neither ChangeEventsSupported
    ''' nor ConfigurationChanged is ever used. NCo refuses a second registration until the first is
    ''' unregistered, and it listens for change events when they are supported.
    ''' </summary>
    Public Shared Sub RegisterDestinationConfiguration(config As IDestinationConfiguration)
        configuration = config
    End Sub

    ''' <summary>Nothing while no configuration is registered or it gives no parameters for the name.</summary>
    Public Shared Function TryGetDestination(destinationName As String) As RfcDestination
        If configuration Is Nothing Then Return Nothing
        Dim parameters = configuration.GetParameters(destinationName)
        If parameters Is Nothing OrElse parameters.Count = 0 Then Return Nothing
        Return New RfcDestination(destinationName, parameters)
    End Function

    Public Shared Function GetDestination(destinationName As String) As RfcDestination
        Dim destination = TryGetDestination(destinationName)
        If destination Is Nothing Then Throw New InvalidOperationException("Destination " & destinationName & " is not configured.")
        Return destination
    End Function
End Class

Public Class RfcDestination
    Friend ReadOnly Name As String
    Friend ReadOnly Parameters As RfcConfigParameters
    Public ReadOnly Property Repository As New RfcRepository()

    Friend Sub New(destinationName As String, config As RfcConfigParameters)
        Name = destinationName
        Parameters = config
    End Sub
End Class

Public Class RfcRepository
    Public Function CreateFunction(name As String) As IRfcFunction
        ' Only names in StandInSapSystem's list pass, and any other name gets an
        ' ArgumentException. NCo reads a module's metadata from the SAP system behind the
        ' destination.
        If Not StandInSapSystem.Answers(name) Then Throw New ArgumentException("Function module " & name & " is not in the repository.")
        Return New RfcFunction(name)
    End Function
End Class

''' <summary>
''' Calls between BeginContext and EndContext on one thread share one session, so a posting waits
''' there for BAPI_TRANSACTION_COMMIT. Outside a context every call has a session of its own.
''' </summary>
Public NotInheritable Class RfcSessionManager
    <ThreadStatic> Private Shared context As List(Of Action)

    Public Shared Sub BeginContext(destination As RfcDestination)
        ' The destination argument is ignored, so one context per thread serves every destination.
        ' NCo keeps a stateful context per destination.
        context = New List(Of Action)
    End Sub

    Public Shared Sub EndContext(destination As RfcDestination)
        context = Nothing
    End Sub

    Friend Shared ReadOnly Property Session As List(Of Action)
        Get
            Return If(context, New List(Of Action))
        End Get
    End Property
End Class

Public Interface IRfcField
    Sub SetValue(value As Object)
    Function GetValue() As Object
End Interface

Public Interface IRfcStructure
    Default ReadOnly Property Item(name As String) As IRfcField
    Default ReadOnly Property Item(index As Integer) As IRfcField
    ReadOnly Property ElementCount As Integer
    Sub SetValue(name As String, value As Object)
    Function GetValue(name As String) As Object
End Interface

Public Interface IRfcTable
    Inherits IEnumerable(Of IRfcStructure)
    Default ReadOnly Property Item(index As Integer) As IRfcStructure
    ReadOnly Property RowCount As Integer
    ''' <summary>Puts a new empty row at index 0.</summary>
    Sub Insert()
End Interface

Public Interface IRfcFunction
    Sub SetValue(name As String, value As Object)
    Function GetTable(name As String) As IRfcTable
    Function GetStructure(name As String) As IRfcStructure
    Sub Invoke(destination As RfcDestination)
End Interface

Friend Class RfcField
    Implements IRfcField
    Friend ReadOnly Name As String
    Private value As Object = ""

    Friend Sub New(fieldName As String)
        Name = fieldName
    End Sub

    Public Sub SetValue(newValue As Object) Implements IRfcField.SetValue
        value = newValue
    End Sub

    Public Function GetValue() As Object Implements IRfcField.GetValue
        Return value
    End Function
End Class

''' <summary>Fields in the order they were first named, found whatever the case of the name.</summary>
Friend Class RfcStructure
    Implements IRfcStructure
    Friend ReadOnly Fields As New List(Of RfcField)

    Default Public ReadOnly Property Item(name As String) As IRfcField Implements IRfcStructure.Item
        Get
            ' Any name adds a field here, and GetValue of an unknown name gives "". NCo
            ' structures, tables and functions take their fields from metadata and reject names
            ' that are not in it.
            Dim field = Find(name)
            If field Is Nothing Then
                field = New RfcField(name)
                Fields.Add(field)
            End If
            Return field
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As IRfcField Implements IRfcStructure.Item
        Get
            Return Fields(index)
        End Get
    End Property

    Public ReadOnly Property ElementCount As Integer Implements IRfcStructure.ElementCount
        Get
            Return Fields.Count
        End Get
    End Property

    Public Sub SetValue(name As String, value As Object) Implements IRfcStructure.SetValue
        Item(name).SetValue(value)
    End Sub

    ''' <summary>A field never set reads as "".</summary>
    Public Function GetValue(name As String) As Object Implements IRfcStructure.GetValue
        Dim field = Find(name)
        Return If(field Is Nothing, "", field.GetValue())
    End Function

    Private Function Find(name As String) As RfcField
        Return Fields.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Function ToString() As String
        Return String.Join(", ", Fields.Select(Function(f) f.Name & "=" & Convert.ToString(f.GetValue(), Globalization.CultureInfo.InvariantCulture)))
    End Function
End Class

Friend Class RfcTable
    Implements IRfcTable
    Friend ReadOnly Rows As New List(Of RfcStructure)

    Default Public ReadOnly Property Item(index As Integer) As IRfcStructure Implements IRfcTable.Item
        Get
            Return Rows(index)
        End Get
    End Property

    Public ReadOnly Property RowCount As Integer Implements IRfcTable.RowCount
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub Insert() Implements IRfcTable.Insert
        Rows.Insert(0, New RfcStructure())
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of IRfcStructure) Implements IEnumerable(Of IRfcStructure).GetEnumerator
        Return Rows.Cast(Of IRfcStructure)().GetEnumerator()
    End Function

    Private Function GetEnumeratorOfObjects() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>
''' GetTable and GetStructure give the same object for the same name each time; Invoke lets the
''' stand-in system fill them in place.
''' </summary>
Friend Class RfcFunction
    Implements IRfcFunction
    Friend ReadOnly Name As String
    Friend ReadOnly Parameters As New RfcStructure()
    Friend ReadOnly Tables As New Dictionary(Of String, RfcTable)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Structures As New Dictionary(Of String, RfcStructure)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(functionName As String)
        Name = functionName
    End Sub

    Public Sub SetValue(name As String, value As Object) Implements IRfcFunction.SetValue
        Parameters.SetValue(name, value)
    End Sub

    Public Function GetTable(name As String) As IRfcTable Implements IRfcFunction.GetTable
        If Not Tables.ContainsKey(name) Then Tables(name) = New RfcTable()
        Return Tables(name)
    End Function

    Public Function GetStructure(name As String) As IRfcStructure Implements IRfcFunction.GetStructure
        If Not Structures.ContainsKey(name) Then Structures(name) = New RfcStructure()
        Return Structures(name)
    End Function

    Public Sub Invoke(destination As RfcDestination) Implements IRfcFunction.Invoke
        StandInSapSystem.Answer(destination, Me, RfcSessionManager.Session)
    End Sub
End Class
