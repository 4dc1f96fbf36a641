' Stands in for ESRI.ArcGIS.Display: the screen display and the symbol kinds the add-in names.
Namespace ESRI.ArcGIS.Display
Public Interface IDisplay : End Interface
Public Interface IScreenDisplay : Inherits IDisplay : End Interface
Public Interface IRgbColor : End Interface
Public Interface ISymbol : End Interface
Public Interface IMarkerSymbol : End Interface
Public Interface ILineSymbol : End Interface
Public Interface IFillSymbol : End Interface
Public Interface ITextSymbol : End Interface
Public Class ScreenDisplay : Implements IScreenDisplay : End Class
''' <summary>
''' Symbols here carry no colour, size or style, unlike ArcObjects symbols.
''' </summary>
Public Class SimpleMarkerSymbol : Implements ISymbol, IMarkerSymbol : End Class
Public Class SimpleLineSymbol : Implements ISymbol, ILineSymbol : End Class
Public Class SimpleFillSymbol : Implements ISymbol, IFillSymbol : End Class
Public Class TextSymbol : Implements ISymbol, ITextSymbol : End Class
End Namespace
