Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading
Imports WaspPad
Imports WaspPad.NodeView

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the window tests on one thread, creates Main as the program does, and answers the
''' modal windows it opens.
''' </summary>
Friend Module Ui
    Private ReadOnly s_queue As New BlockingCollection(Of Action)
    Private s_thread As Thread

    ''' <summary>
    ''' Runs action on the test window thread and rethrows what it throws.
    ''' </summary>
    Sub Run(ByVal action As Action)
        If s_thread Is Nothing Then
            s_thread = New Thread(Sub()
                                      For Each a As Action In s_queue.GetConsumingEnumerable()
                                          a()
                                      Next
                                  End Sub)
            s_thread.IsBackground = True
            s_thread.SetApartmentState(ApartmentState.STA)
            s_thread.Start()
        End If
        Dim exThrown As Exception = Nothing
        Dim done As New ManualResetEvent(False)
        s_queue.Add(Sub()
                        Try
                            action()
                        Catch ex As Exception
                            exThrown = ex
                        Finally
                            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                f.Dispose()
                            Next
                            done.Set()
                        End Try
                    End Sub)
        done.WaitOne()
        If exThrown IsNot Nothing Then Throw New Exception(exThrown.Message, exThrown)
    End Sub

    ''' <summary>
    ''' Lets the window process what is queued for it.
    ''' </summary>
    Sub Pump(Optional ByVal iMs As Integer = 300)
        Dim tEnd As Date = Now.AddMilliseconds(iMs)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Now < tEnd
    End Sub

    ''' <summary>
    ''' Marks the start-up questions (registration, news check) as dealt with, so Main opens none.
    ''' </summary>
    Sub SkipStartupQuestions()
        RegVerLib.g_RegVerLibReg.SetAppName("Promopad")
        RegVerLib.g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.RegistrationDealtwith, True)
        RegVerLib.g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.DateLastUpdated, Now)
    End Sub

    ''' <summary>
    ''' Creates and shows Main as My.Application does, with sArgs as its command line.
    ''' </summary>
    Function StartMain(ByVal ParamArray sArgs() As String) As Main
        SkipStartupQuestions()
        GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .SetValue(WaspPad.My.MyProject.Application, New ReadOnlyCollection(Of String)(sArgs))
        Dim main As New Main()
        main.Show()
        main.Activate()
        Pump()
        Return main
    End Function

    Function TreeOf(ByVal main As Main) As CTree
        Return main.Controls.OfType(Of CTree)().First()
    End Function

    ''' <summary>
    ''' Answers the next modal window with a result, by its button text, or with an action.
    ''' </summary>
    Sub Answer(ByVal answer As Action(Of Form))
        Dim timer As New Windows.Forms.Timer()
        timer.Interval = 100
        AddHandler timer.Tick, Sub()
                                   Dim f As Form = Form.ActiveForm
                                   If f IsNot Nothing AndAlso f.Modal Then
                                       timer.Stop()
                                       answer(f)
                                   End If
                               End Sub
        timer.Start()
    End Sub

    Sub AnswerButton(ByVal sButtonText As String)
        Answer(Sub(f) FindControls(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = sButtonText).PerformClick())
    End Sub

    Function FindControls(Of T As Control)(ByVal c As Control) As IEnumerable(Of T)
        Dim z As New List(Of T)
        For Each child As Control In c.Controls
            If TypeOf child Is T Then z.Add(CType(child, T))
            z.AddRange(FindControls(Of T)(child))
        Next
        Return z
    End Function
End Module

''' <summary>
''' Mono's Application.DoEvents (Ui.Pump) dispatches key messages without the pre-processing
''' Application.Run's loop gives them (ProcessCmdKey, ProcessDialogKey); this filter gives it.
''' </summary>
Friend Class CMessageLoopKeys
    Implements IMessageFilter
    Private Shared s_bAdded As Boolean

    Shared Sub Ensure()
        If Not s_bAdded Then Application.AddMessageFilter(New CMessageLoopKeys())
        s_bAdded = True
    End Sub

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_KEYDOWN As Integer = &H100, WM_SYSKEYDOWN As Integer = &H104
        Dim c As Control = Control.FromHandle(m.HWnd)
        Return (m.Msg = WM_KEYDOWN Or m.Msg = WM_SYSKEYDOWN) AndAlso c IsNot Nothing _
            AndAlso c.PreProcessControlMessage(m) = PreProcessControlState.MessageProcessed
    End Function
End Class
