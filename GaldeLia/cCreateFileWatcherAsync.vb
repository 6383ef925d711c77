Imports System.ComponentModel
Imports System.IO


''' <summary>
''' This class can instantly be constructed (without shutting down. e.g. Sleep() for several
''' seconds) while its BackGroundWorker does the job in background. This pays off big time
''' if first guessing suggest shutting down the main thread for several seconds before main thread
''' goes running. If another job gets the chance to run in background with no special optimization
''' it most times doesn't take more than one or max two 100-th of a second. But if the thread
''' is suspended for several seconds you have enough thread-time to take into account, what
''' actually should be done. Because raising event is guaranteed here, short circuit solutions
''' like deadlines with repetitive timer progress are no used.
''' </summary>
''' <remarks></remarks>
Public Class cCreateFileWatcherAsync


#Region "Constructor-Destructor"

    ''' <summary>
    ''' Returns at once. The watcher or the error text arrives only through evReady.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal sFilter As String, ByVal oNotifyFilters As IO.NotifyFilters)

        m_sPath = sPath
        m_sFilter = sFilter
        m_oNotifyFilters = oNotifyFilters

        m_bgw = New BackgroundWorker
        ' Attach a handler to evReady right after construction. Completion is raised through the
        ' SynchronizationContext current at this point; on a UI thread it cannot run before the
        ' current code returns.
        m_bgw.RunWorkerAsync()

    End Sub

#End Region


#Region "Private Area"


    Private m_sPath As String
    Private m_sFilter As String
    Private m_oNotifyFilters As NotifyFilters

    ''' <summary>
    ''' Stays Nothing when the watcher was created.
    ''' </summary>
    Private m_sErr As String

    Private WithEvents m_bgw As BackgroundWorker
    Private m_fsw As FileSystemWatcher


    ''' <summary>
    ''' Each failure only sets m_sErr and nothing is rethrown, so evReady always fires.
    ''' </summary>
    Private Sub m_bgw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles m_bgw.DoWork

        If Len(m_sPath) = 0 Then

            m_sErr = "No valid path was specified"

        ElseIf Len(m_sFilter) = 0 Then

            m_sErr = "No valid filter was specified"

        Else

            Try

                ' CreateDirectory also creates missing parent folders.
                If Not Directory.Exists(m_sPath) Then Directory.CreateDirectory(m_sPath)

                Try

                    ' Raises an error (if job cannot get accomplished)
                    m_fsw = New FileSystemWatcher(m_sPath, m_sFilter) With {
                        .NotifyFilter = m_oNotifyFilters,
                        .EnableRaisingEvents = True
                    }

                Catch ex As Exception

                    m_sErr = "Cannot create desired FileSystemWatcher for path '" & m_sPath & "' cause " & ex.ToString

                End Try


            Catch exDirNotFnd As DirectoryNotFoundException

                m_sErr = "Cannot create desired directory '" & m_sPath & "' cause DirectoryNotFoundException. Please check access to specified path!"

            Catch ex As Exception

                m_sErr = "Cannot create desired directory '" & m_sPath & "' cause " & ex.ToString

            End Try

        End If

    End Sub


    ''' <summary>
    ''' On success fsw is set and sErr is Nothing. On any failure fsw is Nothing and sErr describes
    ''' the cause.
    ''' </summary>
    Public Event evReady(ByVal sender As Object, ByVal fsw As IO.FileSystemWatcher, ByVal sErr As String)

    Private Sub m_bgw_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted

        RaiseEvent evReady(Me, m_fsw, m_sErr)

    End Sub


#End Region

End Class
