Imports System.Net.WebClient
Public Class Frmautoupdate
    Public Property Stop_pro() As String
        Get
            Return m_Stop_pro
        End Get
        Set(ByVal value As String)
            m_Stop_pro = value
        End Set
    End Property
    Private m_Stop_pro As String
    Private Sub Frmautoupdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Stop_pro = "no"
        Static mt As Threading.Mutex ' a mutex is a systemwide named synchronization object; Static keeps it open while this form lives
        Dim mtexApp As Boolean ' bool to test against
        mt = New System.Threading.Mutex(True, "UpdateRunning", mtexApp) ' instantiate the mutex and set it's name
        ' mtexApp is True only when this call created the named mutex, so no other updater has it
        ' open.
        If mtexApp = True Then ' this will run the first time through as true
            mt.ReleaseMutex() ' releasing ownership of the mutex
        Else ' the mutex already exists so just exit leaving the first instance running
            System.Windows.Forms.Application.Exit()
        End If
    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stop the timer first so this tick runs the update only once.
        Timer1.Enabled = False
        KillAppExe()
        Kill_Getdata()
        ProcessUpdate()
        ' Ends the process at once with exit code 1.
        Environment.Exit(1)
    End Sub


End Class
