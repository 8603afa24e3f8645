' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the Maplex label engine.
Namespace ESRI.ArcGIS.Maplex
    Public Interface IMaplexAnnotateMap
    End Interface
End Namespace
