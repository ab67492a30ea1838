Imports QualaTro.Reader
Imports System.ComponentModel
Imports System.Threading
Imports System.Media
Imports System.Globalization.CultureInfo
Imports GardeNix.NapexOptions
Imports GardeNix
Imports System.Math
Imports System.IO.Path
Imports WebCam_Capture
Imports System.Drawing.Imaging
Imports RenleTro
Imports System.Drawing.Drawing2D
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports WIA



Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
