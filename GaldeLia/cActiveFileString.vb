Imports System.Text
Imports System.Runtime.InteropServices

Imports AccVbLib.AccVbLib


''' <summary>
''' ActiveFileString(s) are meant to supply components (that live on a user-level scope alike single
''' forms, usercontrols - or even short-lived threads) with an efficient way to handle persistant data.
''' 
''' <para>The distinguishing feature if compared with ordinary strings is, that the whole file is being
''' hold in a safe cache. This guarantees, that - from the very first constructor call on - every write
'''  action (with a failback-timer) will be handled in the actual application's domain... and immediately
''' optimized for a subsequent Read() action (that by itself is executed by directly coming
''' from the cache).</para>
'''
''' <para>Each of these ActiveFile(String) distinct Write( calls gets a permanent, but time
''' delayed (500 msec failback-timer) treatment in order to hold disk-write time, the file lock
''' and concurrency considerably at a low level.</para>
'''
''' <para>By subscribing to the FileSystemWatcher.Deleted event, each of these ActiveFile instances
''' takes an appropriate action. It restores the file, that shouldn't get deleted. (As a consequence
''' if some programmer tries to delete a file manually - there is an ActiveFile alive that considers
''' deletion of it's file being done in error).</para>
'''
''' <para>In order to synchronize file contents writes among several "cooperating" applications
''' there is a high-tech syncing available. You switch it on with the parameter bSyncFiles
''' of the constructors. The constructor then
''' looks, whether a sync-file exists in a preconfigured directory an can find another
''' ActiveFileString file with the same sync-key. Even in cases, where the constructor is called
''' multiple times, AT ONE TIME (!) and by different instances in different threads - an optimum
''' of synced ActiveFileStrings of one synckey instance all observe every update of one of its
''' sync-siblings.</para>
'''
''' <para>An ActiveFile instances (ActiveFileString is a derived class of this base class
''' ActiveFile) supplies a constructor with a Boolean parameter called bDeleteEmptyFiles with a default of False.
''' Setting this flag for a specific file in General.config surly results in this file to
''' be outdated immediately afterwards (due to nearly no observed content and the fact that
''' 0-length-files, that due to a specific moment of the FSW could have been already missing, cannot get deleted.</para>
'''
''' <para>Since GaldeLia V1.1.5 ActiveFileFirm supplies a sophisticated locking mechanism for
''' ActiveFiles that get written through different instances of ActiveFilesString objects.
''' There is no dependency whether such objects are constructed in the same application domain.
''' This was done in order to ensure a gap-free sync process among a subscribing group of objects.
''' Each decent member of this group can contest a foreign member. Ensuring following goals:
''' 1. No syncing (reading or writing) of an ActiveFile is performed while another group member
'''    holds a lock and therefore 'owns' the data substance.
''' 2. In case of a "war" of competing applications who actualy owns the lock, the application
'''    with the youngest date of writing (or reading in cases of applications that serve as
'''    RDONLY-services) counts.
''' 3. as long read requests are promised, a read lock is not removed prematurely by
'''    programming mistake.
''' 4. In case of application failure (UnhandledException) while a lock is hold, the lock
'''    dies gently.
'''    This case is cared for six hours for this last instance, that had hold a lock.
'''    If a lock is older than six hours and at least its last owner (at the very moment,
'''    when the ActiveFileStringManagerFirm recognizes it) died, it gets cleared.
'''    In normal case the last owner is the youngest member of this group that executed a lock.
'''    In rare "death-order" cases, where the very elder member who ever owned and died so far,
'''    the deadline is so high, that nothing but a real UnhandledException exception could
'''    violate it.</para>
''' </summary>
''' <remarks></remarks>
Public Class cActiveFileString
    Inherits cActiveFile


#Region "Constructor / Destructor"

    ''' <summary>
    ''' Every argument except enc goes unchanged to cActiveFile. The encoding is used only in this
    ''' class.
    ''' </summary>
    Public Sub New(ByVal sFilePath As String,
                   Optional ByVal sTemplateFile As String = "",
                   Optional ByVal enc As System.Text.Encoding = Nothing,
                   Optional ByVal bDisableWriteUntilFirstRead As Boolean = False,
                   Optional ByVal bSyncFiles As Boolean = False,
                   Optional ByVal bDeleteEmptyFiles As Boolean = False,
                   Optional sKey As String = Nothing,
                   Optional bForceEncryption As Boolean = False,
                   Optional bErrorIfDoesntExist As Boolean = False,
                   Optional em As AccVbLib.cEncryptOnDemand.eEncryptionMethod = AccVbLib.cEncryptOnDemand.eEncryptionMethod.NONE)

        MyBase.New(sFilePath,
                   sTemplateFile,
                   bDisableWriteUntilFirstRead,
                   bSyncFiles,
                   bDeleteEmptyFiles,
                   sKey,
                   bForceEncryption,
                   bErrorIfDoesntExist,
                   em)

        ' If enc is Nothing, AccVb_Encoding is used.
        m_enc = AccVb_Encoding

        If enc IsNot Nothing Then m_enc = enc


    End Sub


#End Region


#Region "Private and Friend-scope Declarations"

    ''' <summary>
    ''' ReadOnly and set only in the constructor, so reads and writes always use the same encoding.
    ''' Using two different encodings would garble non-ASCII text.
    ''' </summary>
    Private ReadOnly m_enc As System.Text.Encoding

#End Region


#Region "Public Properties"

    ''' <summary>
    ''' This hides the byte-array FileContent of cActiveFile. A caller holding the object as
    ''' cActiveFile gets raw bytes, not this string.
    ''' </summary>
    Public Property FileContent() As String

        Get
            ' Each Get decodes the whole cached content again, so a caller that reads often should
            ' keep the returned string. GetString does not strip a byte-order mark; a file that
            ' starts with one reads with a leading U+FEFF.
            Return m_enc.GetString(MyBase.FileContent)
        End Get

        Set(ByVal value As String)

            ' Writing Nothing is stored as an empty string, which gives zero bytes.
            If value Is Nothing Then value = ""
            ' GetBytes writes no byte-order mark.
            MyBase.FileContent = m_enc.GetBytes(value)

        End Set

    End Property

#End Region


End Class
