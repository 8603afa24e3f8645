' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the geoprocessor, without a geoprocessing engine.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGeoProcessorResult
        ReadOnly Property Status As esriJobStatus
    End Interface

    Public Interface IGeoProcessor
        Property AddOutputsToMap As Boolean
        Property OverwriteOutput As Boolean
        ReadOnly Property MessageCount As Integer
        Function GetMessage(index As Integer) As String
        Function GetMessages(severity As Integer) As String
        Function Execute(name As String, parameters As IVariantArray, trackCancel As ITrackCancel) As IGeoProcessorResult
    End Interface

    ''' <summary>There is no geoprocessing engine: each tool run fails and leaves an error message.</summary>
    Public Class GeoProcessorClass
        Implements IGeoProcessor, IGeoProcessorResult
        Private ReadOnly _messages As New List(Of String)
        Public Property AddOutputsToMap As Boolean Implements IGeoProcessor.AddOutputsToMap
        Public Property OverwriteOutput As Boolean Implements IGeoProcessor.OverwriteOutput
        Public ReadOnly Property Status As esriJobStatus = esriJobStatus.esriJobFailed Implements IGeoProcessorResult.Status
        Public ReadOnly Property MessageCount As Integer Implements IGeoProcessor.MessageCount
            Get
                Return _messages.Count
            End Get
        End Property
        Public Function GetMessage(index As Integer) As String Implements IGeoProcessor.GetMessage
            Return _messages(index)
        End Function
        ''' <summary>
        ''' The severity argument is ignored in this stub, so every stored message comes back joined
        ''' by newlines, unlike ArcObjects, where severity picks which messages are returned.
        ''' </summary>
        Public Function GetMessages(severity As Integer) As String Implements IGeoProcessor.GetMessages
            Return String.Join(Environment.NewLine, _messages)
        End Function
        Public Function Execute(name As String, parameters As IVariantArray, trackCancel As ITrackCancel) As IGeoProcessorResult Implements IGeoProcessor.Execute
            _messages.Add("ERROR: no geoprocessing engine to run " & name)
            Return Me
        End Function
    End Class

End Namespace
