' Stores the logins reported for an entity as rows of the "login-statistics" extension. Each login
' becomes one object whose Column attributes map its Name, Department and Login onto that
' extension.
Imports System.Data.SqlTypes

Imports ProspectDirector.Core.Extensions.Objects
Imports Ex = ProspectDirector.Core

''' <summary>
''' Represents login statistics reported by an Elixir Server.
''' </summary>
Friend NotInheritable Class LoginStatistics

#Region " CONSTANTS "

  ''' <summary>
  ''' Login statistics extension ID.
  ''' </summary>
  Private Const EXTENSION_ID As String = "login-statistics"

#End Region

#Region " SHARED "

  Friend Shared Sub Update(entID As Integer, logins As Ex.Elixir.ElixirLoginCollection)

    ' A null or empty collection returns before any session is opened.
    If (logins Is Nothing OrElse logins.Count = 0) Then Return

    Dim session = New ObjectSession()

    For Each e In logins

      ' Logins outside the range SqlDateTime can hold are skipped, e.g. an unset Date
      ' (Date.MinValue) is passed over instead of failing the save.
      If (e.Login < SqlDateTime.MinValue.Value OrElse
        e.Login > SqlDateTime.MaxValue.Value) Then Continue For

      Dim dto = New LoginStatistics() With {
        .Name = e.Name,
        .Department = e.Department,
        .Login = e.Login
      }
      ' Each login is saved and flushed on its own, so earlier rows are already written if a later
      ' one throws.
      session.Save(dto, entID, 0)
      session.Flush()

    Next

  End Sub

#End Region

#Region " PRIVATE "

  Private _Name As String
  Private _Department As String
  Private _Login As Date

  <Column(EXTENSION_ID, "name")>
  Friend Property Name As String
    Get
      Return _Name
    End Get
    Set(value As String)
      _Name = value
    End Set
  End Property

  <Column(EXTENSION_ID, "department")>
  Friend Property Department As String
    Get
      Return _Department
    End Get
    Set(value As String)
      _Department = value
    End Set
  End Property

  <Column(EXTENSION_ID, "login-date")>
  Friend Property Login As Date
    Get
      Return _Login
    End Get
    Set(value As Date)
      _Login = value
    End Set
  End Property

#End Region

End Class
