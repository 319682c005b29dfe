Imports ESRI.ArcGIS.Geodatabase

Partial Public Class clsJFLtoMXD

    ''' <summary>
    ''' The feature class of the open map's layer of that name, compared without regard to case;
    ''' Nothing, with an error event, when the map has no such layer.
    ''' </summary>
    Private Function FindEsriLayerFeatureClass(ByVal sESRILayer As String) As FeatureClass
        If Not _map Is Nothing Then
            For i As Integer = 0 To _map.LayerCount - 1
                If _map.Layer(i).Name.ToUpper = sESRILayer.ToUpper Then Return _map.Layer(i).FeatureClass
            Next
        End If
        raiseError("Layer not found:" & sESRILayer)
        Return Nothing
    End Function

    ''' <summary>
    ''' Hands one JFL record to updateOrInsert on the layer's feature class, which is kept in
    ''' info.ESRIFC until another document opens. While COMMITONLYEDITS holds, records without an
    ''' _EDITTED value are left out.
    ''' </summary>
    Private Sub ApplyEntityToMXD(ByVal sESRILayer As String, ByVal sFOID As String, ByVal sLine As String, ByVal info As classInfo)
        If _bCommitOnlyEdits And pelritoUtils.ExtractJSONfield("_EDITTED", sLine) = "" Then
            raiseMessage("Not edited, left out:" & sFOID)
            Exit Sub
        End If
        If info.ESRIFC Is Nothing Then info.ESRIFC = FindEsriLayerFeatureClass(sESRILayer)
        If info.ESRIFC Is Nothing Then Exit Sub
        updateOrInsert(pelritoUtils.ExtractJSONfield("_CLASS", sLine), sFOID, sLine, info)
    End Sub

    ''' <summary>
    ''' Writes the layer's features to the JFL file and returns their count; 0 when the layer
    ''' isn't there.
    ''' </summary>
    Private Function FindAndConvertEsriLayer(ByVal sESRILayer As String, ByVal info As classInfo, ByVal sFilter As String, ByVal sJFLClass As String, ByVal sJFL As String) As Integer
        info.ESRIFC = FindEsriLayerFeatureClass(sESRILayer)
        If info.ESRIFC Is Nothing Then Return 0
        Return ConvertEsriLayerToJFL(sJFLClass, sJFL, sFilter, info)
    End Function

End Class
