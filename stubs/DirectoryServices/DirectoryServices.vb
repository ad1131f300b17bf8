' Stand-in for System.DirectoryServices for the controls: Mono's has no DirectoryEntry.Guid, by
' which both controls key their groups. It holds only the members the controls call and does the
' work over Novell.Directory.Ldap, which Mono ships. A path is LDAP://host[:port][/DN]; without a
' DN the search starts at the server's default base, as a search of an Active Directory domain
' starts at the domain. Connection and logon failures carry Active Directory's messages, which the
' controls read.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Inherits Component

        Private m_sHost As String
        Private m_iPort As Integer = 389
        Private m_sDn As String = ""
        Private m_objEntry As LdapEntry

        Public Property Username As String
        Public Property Password As String

        Public Sub New(ByVal sPath As String)
            Dim sServer As String = sPath.Substring("LDAP://".Length)
            Dim iSlash As Integer = sServer.IndexOf("/")
            If iSlash >= 0 Then
                m_sDn = sServer.Substring(iSlash + 1).Replace("\/", "/")
                sServer = sServer.Remove(iSlash)
            End If
            Dim sParts() As String = sServer.Split(":"c)
            m_sHost = sParts(0)
            If sParts.Length > 1 Then m_iPort = CInt(sParts(1))
        End Sub

        Friend Sub New(ByVal objParent As DirectoryEntry, ByVal objEntry As LdapEntry)
            Me.New("LDAP://" & objParent.m_sHost & ":" & objParent.m_iPort & "/" & objEntry.DN)
            Username = objParent.Username
            Password = objParent.Password
        End Sub

        Friend ReadOnly Property DistinguishedName As String
            Get
                Return m_sDn
            End Get
        End Property

        ''' <summary>The relative name, e.g. CN=Operators: the DN up to its first unescaped comma.</summary>
        Public ReadOnly Property Name As String
            Get
                Return Regex.Match(m_sDn, "^(\\.|[^,])*").Value
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Entry())
            End Get
        End Property

        ''' <summary>The entry's objectGUID.</summary>
        Public ReadOnly Property Guid As Guid
            Get
                Dim sbGuid() As SByte = Entry().getAttribute("objectGUID").ByteValue
                Dim bGuid(sbGuid.Length - 1) As Byte
                Buffer.BlockCopy(sbGuid, 0, bGuid, 0, sbGuid.Length)
                Return New Guid(bGuid)
            End Get
        End Property

        ''' <summary>Reads the entry's attributes on first use, as a directory entry binds lazily.</summary>
        Private Function Entry() As LdapEntry
            If m_objEntry Is Nothing Then
                Dim objConnection As LdapConnection = Connect()
                Try
                    m_objEntry = objConnection.Read(m_sDn)
                Finally
                    Disconnect(objConnection)
                End Try
            End If
            Return m_objEntry
        End Function

        Friend Function Connect() As LdapConnection
            Dim objConnection As New LdapConnection()
            Try
                objConnection.Connect(m_sHost, m_iPort)
                objConnection.Bind(Username, Password)
            Catch ex As LdapException When ex.ResultCode = LdapException.CONNECT_ERROR
                Throw New COMException("The server is not operational.", ex)
            Catch ex As LdapException When ex.ResultCode = LdapException.INVALID_CREDENTIALS
                Throw New COMException("Logon failure: unknown user name or bad password.", ex)
            End Try
            Return objConnection
        End Function

        ''' <summary>Closes a connection. Novell.Directory.Ldap sends an unbind, on which the server
        ''' closes the socket, and then aborts its reader thread, which may be stopping by then: Mono
        ''' ends the whole process when it aborts a stopping thread, and the library now and then
        ''' reads the stopped thread as null. So the connection's bind is forgotten first: no unbind
        ''' is sent and the reader is aborted while it waits. A NullReferenceException is still
        ''' dropped, as the socket is closed by then.</summary>
        Friend Shared Sub Disconnect(ByVal objConnection As LdapConnection)
            Dim objInner As Object = GetType(LdapConnection).GetField("conn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objConnection)
            objInner.GetType().GetField("bindProperties", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(objInner, Nothing)
            Try
                objConnection.Disconnect()
            Catch ex As NullReferenceException
            End Try
        End Sub

    End Class

    Public Class PropertyCollection

        Private m_objEntry As LdapEntry

        Friend Sub New(ByVal objEntry As LdapEntry)
            m_objEntry = objEntry
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_objEntry.getAttributeSet().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sName As String) As PropertyValueCollection
            Get
                Return New PropertyValueCollection(m_objEntry.getAttribute(sName))
            End Get
        End Property

    End Class

    Public Class PropertyValueCollection

        Private m_objAttribute As LdapAttribute

        Friend Sub New(ByVal objAttribute As LdapAttribute)
            m_objAttribute = objAttribute
        End Sub

        ''' <summary>Nothing for no value, the value itself for one, an Object array for several.</summary>
        Public ReadOnly Property Value As Object
            Get
                If m_objAttribute Is Nothing Then Return Nothing
                Dim sValues() As String = m_objAttribute.StringValueArray
                If sValues.Length = 1 Then Return sValues(0)
                Return CType(sValues, Object())
            End Get
        End Property

    End Class

    Public Class DirectorySearcher
        Inherits Component

        Public Property SearchRoot As DirectoryEntry
        Public Property Filter As String = "(objectClass=*)"
        Public ReadOnly Property PropertiesToLoad As New StringCollection
        Public Property Asynchronous As Boolean
        Public Property ClientTimeout As TimeSpan
        Public Property ServerPageTimeLimit As TimeSpan
        Public Property ServerTimeLimit As TimeSpan

        Public Sub New()
        End Sub

        Public Sub New(ByVal objSearchRoot As DirectoryEntry)
            SearchRoot = objSearchRoot
        End Sub

        Public Function FindAll() As SearchResultCollection
            Dim sAttributes(PropertiesToLoad.Count - 1) As String
            PropertiesToLoad.CopyTo(sAttributes, 0)
            Dim objResults As New List(Of SearchResult)
            Dim objConnection As LdapConnection = SearchRoot.Connect()
            Try
                Dim objSearch As LdapSearchResults = objConnection.Search(SearchRoot.DistinguishedName, LdapConnection.SCOPE_SUB, Filter, sAttributes, False)
                While objSearch.hasMore()
                    objResults.Add(New SearchResult(SearchRoot, objSearch.next()))
                End While
            Finally
                DirectoryEntry.Disconnect(objConnection)
            End Try
            Return New SearchResultCollection(objResults)
        End Function

    End Class

    Public Class SearchResultCollection
        Inherits ReadOnlyCollection(Of SearchResult)
        Implements IDisposable

        Friend Sub New(ByVal objResults As IList(Of SearchResult))
            MyBase.New(objResults)
        End Sub

        ''' <summary>Holds nothing open: each search closes its connection once its results are read.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class SearchResult

        Private m_objRoot As DirectoryEntry
        Private m_objEntry As LdapEntry

        Friend Sub New(ByVal objRoot As DirectoryEntry, ByVal objEntry As LdapEntry)
            m_objRoot = objRoot
            m_objEntry = objEntry
        End Sub

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(m_objEntry)
            End Get
        End Property

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(m_objRoot, m_objEntry)
        End Function

    End Class

End Namespace
