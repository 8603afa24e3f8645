' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the code imports this namespace but uses none of its types.
Namespace ESRI.ArcGIS.Output
End Namespace
