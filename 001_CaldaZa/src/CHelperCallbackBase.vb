''' <summary>
''' Base of the helpers that report progress to the caller's TPCallback. m_cbData holds the grains
''' of the running task; a callback answering False aborts it.
''' </summary>
Friend MustInherit Class CHelperCallbackBase
    Inherits CHelperBase

    Protected m_Callback As ITaskProc.TPCallback = Nothing
    Protected m_cbData As ITaskProc.CDataCallback = Nothing

    ''' <summary>
    ''' Calls the callback with data; without a callback or data the task goes on.
    ''' </summary>
    Public Shared Function CallbackHandler(ByVal cb As ITaskProc.TPCallback, ByVal data As ITaskProc.CDataCallback) As Boolean
        If IsNothing(cb) OrElse IsNothing(data) Then Return True
        Return cb(data)
    End Function

    ''' <summary>
    ''' Moves on to the next grain, made of nPages pages.
    ''' </summary>
    Public Shared Function StartGrainCallback(ByVal cb As ITaskProc.TPCallback, ByVal data As ITaskProc.CDataCallback, ByVal nPages As Integer) As Boolean
        If IsNothing(data) Then Return True
        data.nGrain += 1
        data.nGrainPages = nPages
        data.nPage = 0
        data.ps = ITaskProc.CDataCallback.EProcStage.Start
        Return CallbackHandler(cb, data)
    End Function

    ''' <summary>
    ''' Reports that nPage pages of the running grain are under way.
    ''' </summary>
    Public Shared Function StartPageCallback(ByVal cb As ITaskProc.TPCallback, ByVal data As ITaskProc.CDataCallback, ByVal nPage As Integer) As Boolean
        If IsNothing(data) Then Return True
        data.nPage = nPage
        data.ps = ITaskProc.CDataCallback.EProcStage.Page
        Return CallbackHandler(cb, data)
    End Function

    ''' <summary>
    ''' Reports the start of a document's task when made and its end when disposed.
    ''' </summary>
    Public Class CDocumentCallbackHolder
        Implements IDisposable

        Private m_Callback As ITaskProc.TPCallback
        Private m_cbData As ITaskProc.CDataCallback

        Public Sub New(ByVal cb As ITaskProc.TPCallback, ByVal data As ITaskProc.CDataCallback)
            m_Callback = cb
            m_cbData = data
            If Not IsNothing(m_cbData) Then m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Start
            CallbackHandler(m_Callback, m_cbData)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not IsNothing(m_cbData) Then m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Finish
            CallbackHandler(m_Callback, m_cbData)
        End Sub
    End Class

End Class
