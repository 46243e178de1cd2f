Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '<summary>
    '  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class DownloadPics
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '<summary>
        '  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Alrevo.DownloadPics", GetType(DownloadPics).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property Aladin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Aladin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property Divecomputer() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Divecomputer", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property Frog() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Frog", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property Memomouse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Memomouse", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property OSTC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OSTC", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property OSTC2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OSTC2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property Seiko() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Seiko", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property SensusUltra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SensusUltra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property Suunto() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Suunto", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
