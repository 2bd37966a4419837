' Stand-in for the missing LORVAVEX.PROCNASA framework: progress messages from a worker thread to a form.
' The callback raises GralCallBack on the thread (synchronization context) that created it.
' The logic sits under the older name LORVAVEX.EVRERA.BackgroundTask; the PROCNASA types derive from it, so a
' PROCNASA callback or message can be handed to code written against the EVRERA name.
Imports System.Threading

Namespace LORVAVEX.EVRERA.BackgroundTask
    ''' <summary>One message: StepCustom names the step (BEGIN, SHOWSPLASH, PROGRESS, ERROR, FINISHED, …), the rest is its data.</summary>
    Public Class CLS_BackgroundResponseInfo
        Public Property StepCustom As String = ""
        Public Property MssgGral As String = ""
        Public Property MssgDet As String = ""
        Public Property MssgError As String = ""
        Public Property IntValue As Integer
        Public Property StrValue As String = ""
        Public Property BoolValue As Boolean
        Public Property FileName As String = ""
        Public Property TableValue As DataTable
        Public Property Obj As Object
    End Class

    Public Class CLS_BackgroundResponse
        Inherits EventArgs
        Public Property Response As CLS_BackgroundResponseInfo
    End Class

    Public Class CLS_BackgroundCallBack
        Private ReadOnly mContext As SynchronizationContext = SynchronizationContext.Current

        Public Event GralCallBack As EventHandler(Of CLS_BackgroundResponse)

        ''' <summary>Raises GralCallBack on the creating thread and waits for the handler.</summary>
        Public Sub FireEvent(ByVal info As CLS_BackgroundResponseInfo)
            Dim e = CreateResponse(info)
            If mContext Is Nothing OrElse SynchronizationContext.Current Is mContext Then
                RaiseEvent GralCallBack(Me, e)
            Else
                mContext.Send(Sub(state) RaiseEvent GralCallBack(Me, e), Nothing)
            End If
        End Sub

        Protected Overridable Function CreateResponse(ByVal info As CLS_BackgroundResponseInfo) As CLS_BackgroundResponse
            Return New CLS_BackgroundResponse With {.Response = info}
        End Function

        ''' <summary>Starts the worker thread.</summary>
        Public Sub RunMethod(ByVal worker As Thread)
            worker.IsBackground = True
            worker.Start()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.BackgroundTask
    Public Class CLS_BackgroundResponseInfo
        Inherits EVRERA.BackgroundTask.CLS_BackgroundResponseInfo
    End Class

    Public Class CLS_BackgroundResponse
        Inherits EVRERA.BackgroundTask.CLS_BackgroundResponse
    End Class

    Public Class CLS_BackgroundCallBack
        Inherits EVRERA.BackgroundTask.CLS_BackgroundCallBack

        Protected Overrides Function CreateResponse(ByVal info As EVRERA.BackgroundTask.CLS_BackgroundResponseInfo) As EVRERA.BackgroundTask.CLS_BackgroundResponse
            Return New CLS_BackgroundResponse With {.Response = info}
        End Function
    End Class
End Namespace
