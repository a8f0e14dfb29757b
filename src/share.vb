' Declares an empty public class with no members or state.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry

Public Class share


End Class
