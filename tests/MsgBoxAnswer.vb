Imports System.Reflection
Imports System.Threading

''' <summary>
''' Answers the message boxes that the code under test shows, as a user would press OK, and keeps
''' their texts. Start it before the call, Dispose it after.
''' </summary>
Public NotInheritable Class MsgBoxAnswer
    Implements IDisposable

    Private ReadOnly m_texts As New List(Of String)
    Private ReadOnly m_answered As New HashSet(Of Form)
    Private ReadOnly m_answer As DialogResult
    Private m_running As Boolean = True
    Private ReadOnly m_thread As Thread

    Public Sub New(Optional ByVal answer As DialogResult = DialogResult.OK)
        m_answer = answer
        m_thread = New Thread(AddressOf Watch) With {.IsBackground = True}
        m_thread.Start()
    End Sub

    ''' <summary>The texts of the boxes answered so far.</summary>
    Public ReadOnly Property Texts As List(Of String)
        Get
            SyncLock m_texts
                Return New List(Of String)(m_texts)
            End SyncLock
        End Get
    End Property

    Private Sub Watch()
        While m_running
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType().FullName = "System.Windows.Forms.MessageBox+MessageBoxForm" AndAlso f.Visible Then
                        If m_answered.Add(f) Then
                            Dim fi = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                            SyncLock m_texts
                                m_texts.Add(CStr(fi.GetValue(f)))
                            End SyncLock
                            f.Invoke(New MethodInvoker(Sub() f.DialogResult = m_answer))
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Thread.Sleep(50)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_running = False
        m_thread.Join()
    End Sub
End Class
