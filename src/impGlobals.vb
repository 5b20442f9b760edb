''' <summary>
''' Holds shared state and constants for the plug-in: settings, host and plug-in references, paths,
''' the current server, player and type, and the prefix put on chat messages.
''' </summary>
Friend Class impGlobals
    ' Common Constants
    Friend Const IconCancel As Integer = &H60011F8

    ' Common Variables
    Friend Shared impSettings As ObjSettings

    Friend Shared self As Plugin
    Friend Shared myHost As Decal.Adapter.Wrappers.PluginHost
    Friend Shared myPath As String = ""
    Friend Shared DialogPath As String = ""
    Friend Shared SearchPath As String = ""

    Friend Shared curServer As String
    Friend Shared curPlayer As String
    Friend Shared curType As String

    Friend Const impChatPrefix As String = "[Imp] - "
    ''' <summary>
    ''' The prefix and suffix together form an XSLT identity-copy stylesheet, and whatever is placed
    ''' between them becomes the body of its xsl:apply-templates element.
    ''' </summary>
    Friend Const impSortPrefix As String = "<?xml version='1.0'?><xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" ><xsl:output method=""xml"" version=""1.0"" encoding=""UTF-8""/><xsl:template match=""/ | @* | node()""><xsl:copy><xsl:apply-templates select=""@* | node()"">"
    Friend Const impSortSuffix As String = "</xsl:apply-templates></xsl:copy></xsl:template></xsl:stylesheet>"
    Friend Const impSmartIDMask As Integer = &HEC0C90F
End Class
