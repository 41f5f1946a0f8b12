Imports IxmeRa.Weather.Common.Enums
Imports System.Xml.Xsl
Imports IxmeRa.Controls.Helpers
Imports IxmeRa.Weather.Common
Imports IxmeRa.Controls.Helpers.Exceptions
Imports System.Web
Imports System.Web.UI

#Region "Delegates"

#End Region


#Region "Classes"

#Region "Events"

#End Region

#Region "Enums"

#End Region

#End Region

#Region "Interfaces"

#End Region


#Region "Classes"

#End Region
