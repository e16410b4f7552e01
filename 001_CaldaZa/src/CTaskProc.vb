''' <summary>
''' Implements the ITaskProc interface as a thin gate in front of CDIHelper. Every operation first
''' checks that Init has created the helper, then that the exchange object is present, and for
''' conversion, OCR, printing and combining also its mw member, before forwarding the call. The
''' calls must run in the order New, Init, the operations, then Release, and before Init or after
''' Release each operation returns rc_NotInitialized. LoadingSettings is held here and passed to
''' every forwarded call except GetHelperInfo, so changes to it apply from the next call onward.
''' </summary>
Public Class CTaskProc
    Implements ITaskProc.ITaskProc

    '************************************************************************************************
    Private m_DIHelper As CDIHelper

    ''' <summary>
    ''' LoadingSettings starts as an empty CLoadingSettings, so forwarded calls get a settings
    ''' object unless a caller assigns Nothing.
    ''' </summary>
    Public Sub New()
        m_DIHelper = Nothing
        LoadingSettings = New ITaskProc.CLoadingSettings
    End Sub

    '************************************************************************************************
    Public Sub Init(Optional ByVal gs As CaldaZa.ITaskProc.CGlobalSettings = Nothing) Implements ITaskProc.ITaskProc.Init
        'check init state
        If (IsNothing(m_DIHelper)) Then
            'create di helper
            m_DIHelper = New CDIHelper(gs)
        End If
    End Sub

    '************************************************************************************************
    Private _LoadingSettings As ITaskProc.CLoadingSettings
    ''' <summary>
    ''' Assigning a new object swaps the settings used by all later forwarded calls.
    ''' </summary>
    Public Property LoadingSettings() As ITaskProc.CLoadingSettings Implements ITaskProc.ITaskProc.LoadingSettings
        Get
            Return _LoadingSettings
        End Get
        Set(ByVal value As ITaskProc.CLoadingSettings)
            _LoadingSettings = value
        End Set
    End Property

    '************************************************************************************************
    Public Sub Release() Implements ITaskProc.ITaskProc.Release
        ' Release disposes the helper and clears the field, so a later Init builds a fresh
        ' CDIHelper with the global settings given then.
        If (Not IsNothing(m_DIHelper)) Then
            'free di helper
            m_DIHelper.Dispose()

            ' While a helper exists, Init does nothing, so a second Init with other global
            ' settings has no effect until Release has run.
            m_DIHelper = Nothing
        End If
    End Sub

    '************************************************************************************************
#Region "Interfaces"

    '************************************************************************************************
    Public Function GetDocInfo(ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.GetDocInfo
        'check init state
        If (IsNothing(m_DIHelper)) Then
            ' The init check comes first, so before Init even a null dataExchange returns
            ' rc_NotInitialized.
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If

        ' Forwarded without an mw check, unlike ConvertFile.
        Return m_DIHelper.GetDocInfo(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.ConvertFile
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If
        ' mw must be set, and CTEXTHelper.ConvertFile, for one, clones it into each output file
        ' record and passes it to path generation.
        If (IsNothing(dataExchange.mw)) Then
            Return ERetCode.rc_InvalidParameter
        End If

        'process file
        Return m_DIHelper.ConvertFile(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.ExtractEmbeddedFiles
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If

        ' Extraction checks only init state and the exchange object, not mw.
        Return m_DIHelper.ExtractEmbeddedFiles(dataExchange, LoadingSettings)
    End Function

    Public Function GetHelperInfo(ByVal id As ITaskProc.EHelperID, ByRef dataExchange As ITaskProc.CHelperInfo) As ERetCode Implements ITaskProc.ITaskProc.GetHelperInfo
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If

        ' GetHelperInfo passes the helper id instead of LoadingSettings.
        Return m_DIHelper.GetHelperInfo(id, dataExchange)
    End Function

    '************************************************************************************************
    Public Function OCRFile(ByRef dataExchange As ITaskProc.OCR_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.OCRFile
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If
        ' OCR requires mw in the same way conversion does.
        If (IsNothing(dataExchange.mw)) Then
            Return ERetCode.rc_InvalidParameter
        End If

        Return m_DIHelper.OCRFile(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.PrintFile
        ' This is set before any other check, so every error code returned below also tells the
        ' caller not to try another helper.
        If Not IsNothing(dataExchange) Then dataExchange.bCanTryAnotherHelper = False

        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If
        If (IsNothing(dataExchange.mw)) Then
            Return ERetCode.rc_InvalidParameter
        End If

        ' Among these methods, only PrintFile clears bCanTryAnotherHelper before forwarding.
        Return m_DIHelper.PrintFile(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.CombineFilesList
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If
        ' Combining requires mw, while CollageFilesList below doesn't check it.
        If (IsNothing(dataExchange.mw)) Then
            Return ERetCode.rc_InvalidParameter
        End If

        Return m_DIHelper.CombineFilesList(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function CollageFilesList(ByRef dataExchange As ITaskProc.Collage_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.CollageFilesList
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If

        ' Collage checks only init state and a non-null exchange before forwarding.
        Return m_DIHelper.CollageFilesList(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function GetFilesList(ByRef dataExchange As ITaskProc.GetList_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.GetFilesList
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If

        ' Listing files needs no mw and forwards after the two basic checks.
        Return m_DIHelper.GetFilesList(dataExchange, LoadingSettings)
    End Function

    '************************************************************************************************
    Public Function PrintFiles(ByRef dataExchange As ITaskProc.PrintList_DataExchange) As ERetCode Implements ITaskProc.ITaskProc.PrintFiles
        'check init state
        If (IsNothing(m_DIHelper)) Then
            Return ERetCode.rc_NotInitialized
        End If
        'check incoming data
        If (IsNothing(dataExchange)) Then
            Return ERetCode.rc_InvalidDataExchangePtr
        End If

        ' Printing a list of files, unlike PrintFile, neither checks mw nor touches
        ' bCanTryAnotherHelper.
        Return m_DIHelper.PrintFiles(dataExchange, LoadingSettings)
    End Function

#End Region

End Class
