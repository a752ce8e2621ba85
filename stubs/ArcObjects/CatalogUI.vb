' Stand-in for ESRI.ArcGIS.CatalogUI: declares the types and members that TilesOnLine uses.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect As Boolean
        Property Title As String
        Property Name As String
        ReadOnly Property FinalLocation As IGxObject
        ReadOnly Property ReplacingObject As Boolean
        Function DoModalSave(parentWindow As Integer) As Boolean
    End Interface

    Public Interface IGxObjectFilterCollection
        Sub AddFilter(filter As IGxObjectFilter, DefaultFilter As Boolean)
    End Interface

    Public Class GxDialog
        Implements IGxDialog
        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
        Public Property Title As String Implements IGxDialog.Title
        Public Property Name As String Implements IGxDialog.Name
        Public Property FinalLocation As IGxObject Implements IGxDialog.FinalLocation
        Public Property ReplacingObject As Boolean Implements IGxDialog.ReplacingObject
        Public Function DoModalSave(parentWindow As Integer) As Boolean Implements IGxDialog.DoModalSave
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class GxDialogClass
        Inherits GxDialog
    End Class

End Namespace
