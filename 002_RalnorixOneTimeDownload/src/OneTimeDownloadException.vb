Imports System.Security.Permissions
Imports System.Runtime.Serialization
Imports System.Data

''' <summary>
''' Exception thrown when the Ralnorix.OneTimeDownload library encounters an error.
''' </summary>
<Serializable(), DoNotObfuscate()> _
Public NotInheritable Class OneTimeDownloadException : Inherits ApplicationException

    ''' <summary>
    ''' The message is looked up as a resource key. A string that is not a key passes through
    ''' unchanged.
    ''' </summary>
    Sub New(ByVal message As String)
        MyBase.New(GetLocalizedString(message))
    End Sub

    Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(GetLocalizedString(message), innerexception)
    End Sub

    ''' <summary>
    ''' Leaves ExceptionType at Undefined.
    ''' </summary>
    Sub New()
        MyBase.New(GetLocalizedString("Undefined"))
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        m_ExceptionType = CType(info.GetInt32("ExceptionType"), OneTimeDownloadExceptionTypes)
    End Sub

    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("ExceptionType", CInt(m_ExceptionType))
    End Sub

    'Each possible exception has its own enumerated value. This saves space in the
    'dll (the strings only need to appear in one place). This moves some of the
    'error checking from compile time to runtime, but the testing should mostly catch
    'any bad references
    Public Enum OneTimeDownloadExceptionTypes
        ''' <summary>
        ''' Member names are the resource keys, and values count up from 0. Renaming a member
        ''' changes the string looked up, and inserting one renumbers those after it.
        ''' </summary>
        Undefined = 0
        InvalidIDFormat
        InvalidActiveDate
        BadExclusionSet
        BadActiveHours
        BadMaxIPs
        ParentExpired
        ParentExcluded
        ParentMissing
        NestedParents
        NoLicense
        VerificationError
    End Enum

    Private m_ExceptionType As OneTimeDownloadExceptionTypes
    Public ReadOnly Property ExceptionType() As OneTimeDownloadExceptionTypes
        Get
            Return m_ExceptionType
        End Get
    End Property

    '----- THE CODE BELOW THIS LINE SHOULD NOT BE MODIFIED -----

    Private Shared m_ResourceManager As Resources.ResourceManager
    ''' <summary>
    ''' A one-element array is used because SyncLock needs a reference type. Being shared, it
    ''' serializes all threads.
    ''' </summary>
    Private Shared m_SyncRoot(0) As Integer

    Friend Shared Function CreateException(ByVal ExceptionType As OneTimeDownloadExceptionTypes) As OneTimeDownloadException
        Dim InnerException As OneTimeDownloadException = CreateException(ExceptionType, Nothing, Nothing)
        InnerException.m_ExceptionType = ExceptionType
        Return InnerException
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As OneTimeDownloadExceptionTypes, ByVal Parameters As String()) As OneTimeDownloadException
        Dim InnerException As OneTimeDownloadException = CreateException(ExceptionType, Nothing, Parameters)
        InnerException.m_ExceptionType = ExceptionType
        Return InnerException
    End Function

    ''' <summary>
    ''' When no resource exists the lookup returns the key itself, and the message becomes
    ''' "Undefined error". A String.Format failure leaves the unformatted template. The
    ''' constructor looks the finished text up again, which leaves text that is not a key
    ''' unchanged.
    ''' </summary>
    Friend Shared Function CreateException(ByVal ExceptionType As OneTimeDownloadExceptionTypes, ByVal InnerException As Exception, ByVal Parameters As String()) As OneTimeDownloadException
        Dim Template As String = System.Enum.GetName(GetType(OneTimeDownloadExceptionTypes), ExceptionType)
        Dim ExceptionString As String = GetLocalizedString(Template)

        If Template = ExceptionString Then
            ExceptionString = "Undefined error"
        End If

        If Not Parameters Is Nothing Then
            Try
                ExceptionString = String.Format(Globalization.CultureInfo.CurrentCulture, ExceptionString, Parameters)
            Catch
            End Try
        End If

        Dim x As OneTimeDownloadException

        If InnerException Is Nothing Then
            x = New OneTimeDownloadException(ExceptionString)
        Else
            x = New OneTimeDownloadException(ExceptionString, InnerException)
        End If

        x.m_ExceptionType = ExceptionType
        Return x
    End Function

    ''' <summary>
    ''' Returns the key itself when the resource is missing or loading fails. The manager is
    ''' created once, on first use, for "&lt;namespace&gt;.Errors". A Nothing culture means the
    ''' current UI culture.
    ''' </summary>
    Friend Shared Function GetLocalizedString(ByVal ExceptionName As String) As String
        Dim Result As String = ExceptionName
        ' Exceptions are often thrown at a rate approaching one per millisecond (depending on code), and an error
        ' loading the localized string would then throw another exception, (again and again). On Windows95, this
        ' can exhaust all available memory extremely quickly. To avoid such a memory leak, and prevent the cascade
        ' of exceptions that would result, the exceptions thrown when loading the resource are ignored
        Try
            ' The resource manager is reused in order to conserve memory (otherwise a new object would be allocated
            ' for every error, and the garbage collector would move in and costs lots of CPU time). Reusing the object
            ' imposes constraints on its use that require that it be locked for exclusive access.
            SyncLock m_SyncRoot
                If m_ResourceManager Is Nothing Then
                    Dim resourceName As String = GetType(OneTimeDownloadException).Namespace & ".Errors"
                    m_ResourceManager = New Resources.ResourceManager(resourceName, GetType(OneTimeDownloadException).Assembly)
                End If
                Result = m_ResourceManager.GetString(ExceptionName, Nothing)
                ' Gracefully handle an error (but ignore it!)
                If Result Is Nothing Then
                    Result = ExceptionName
                End If
            End SyncLock
        Catch
        End Try
        Return Result
    End Function

End Class
