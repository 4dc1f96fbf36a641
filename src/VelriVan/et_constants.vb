' Graphic and layer kinds for MapGraphicTools.
Namespace VelriVan
Module et_constants
    Friend Const C_Const_All = "ALL", C_Const_Circle = "CIRCLE", C_Const_Ellipse = "ELLIPSE", C_Const_Fill = "FILL", C_Const_Ink = "INK"
    Friend Const C_Const_Line = "LINE", C_Const_Pic = "PICTURE", C_Const_Point = "POINT", C_Const_Raster = "RASTER", C_Const_Rect = "RECTANGLE"
    ''' <summary>
    ''' BearingMarker is the only mixed-case value, so a case-sensitive comparison has to match it
    ''' exactly.
    ''' </summary>
    Friend Const C_Const_Text = "TEXT", C_Const_Graphic_Name_BearingMarker = "BearingMarker"
    ''' <summary>
    ''' Layer kinds carry the L_ prefix and selection kinds the S_ prefix, so no value of one group
    ''' equals one of the other or a plain graphic kind.
    ''' </summary>
    Friend Const C_Const_Layer_Line = "L_LINE", C_Const_Layer_Polygon = "L_POLYGON", C_Const_Layer_Point = "L_POINT"
    Friend Const C_Const_Layer_Point_And_Line = "L_POINT_LINE", C_Const_Layer_Multipoint = "L_MULTIPOINT", C_Const_Layer_Auswahl_Multi_Point_Line_Polygon = "L_ANY"
    Friend Const C_Const_Layer_Selected_Line = "S_LINE", C_Const_Layer_Selected_Polygon = "S_POLYGON", C_Const_Layer_Selected_Point = "S_POINT"
    ''' <summary>
    ''' The selected multipoint kind is spelled S_MULTI_POINT, with an underscore that L_MULTIPOINT
    ''' lacks.
    ''' </summary>
    Friend Const C_Const_Layer_Selected_Multi_Point = "S_MULTI_POINT", C_Const_Layer_Selected_Multi_Point_Line_Polygon = "S_ANY"
End Module
End Namespace
