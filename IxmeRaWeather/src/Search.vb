' A composite web control that lets a user type a place name, look it up and pick one matching
' location id. CreateChildControls builds a textbox, a lookup link button, a grid of candidates
' and a literal for messages, and the other members find these children by the IDs "tSearch",
' "locations" and "results", so those IDs must stay in step. Lookup_Click passes the typed text to
' Functions.SearchForLocation. With one match it raises FoundLocation at once; with several it
' binds the grid so Location_ItemCommand raises it when a row is chosen. All shown text is
' localized with the language that WeatherLanguage keeps in view state.
Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports IxmeRa.Weather.Common
Imports IxmeRa.Controls.Helpers
Imports System.Web.UI.WebControls
Imports System.ComponentModel

<ToolboxData("<{0}:Search runat=server></{0}:Search>"), _
DefaultProperty("Text")> _
Public Class Search
	Inherits WebControl
	Implements IPostBackEventHandler
	Implements INamingContainer

#Region " Event Declarations"

	''' <summary>
	''' Carries a location id, taken from either a single-match lookup or a grid row selection.
	''' </summary>
	Public Event FoundLocation(ByVal LocationId As String)


	''' <summary>
	''' Cell indexes follow the column order set in CreateChildControls: 0 is the select button, 1
	''' the id and 2 the area text, so reordering those columns breaks this handler.
	''' </summary>
	Private Sub Location_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
		If e.CommandName = "select" Then
			Dim tSearch As TextBox
			Dim dg As DataGrid

			If Me.FindControl("tSearch") IsNot Nothing Then
				tSearch = DirectCast(Me.FindControl("tSearch"), TextBox)
				tSearch.Text = e.Item.Cells(1).Text

				If Me.FindControl("locations") IsNot Nothing Then
					dg = DirectCast(Me.FindControl("locations"), DataGrid)
					dg.Visible = False
				End If
			End If

			' The area text is HTML-encoded here because Message writes its text into the literal
			' as raw markup.
			Me.Message("<br/>" & HttpUtility.HtmlEncode(e.Item.Cells(2).Text) & Localization.GetString("Results.Selected", WeatherLanguage), False)
			RaiseEvent FoundLocation(e.Item.Cells(1).Text)
		End If
	End Sub

	Private Sub Lookup_Click(ByVal Sender As Object, ByVal E As EventArgs)
		Dim textboxObj, datagridObj As Object

		textboxObj = Me.FindControl("tSearch")
		If Not textboxObj Is Nothing Then
			Dim t As TextBox
			Dim dg As DataGrid
			Dim ds As DataSet

			t = DirectCast(textboxObj, TextBox)
			datagridObj = Me.FindControl("locations")
			If Not datagridObj Is Nothing Then
				dg = DirectCast(datagridObj, DataGrid)
				ds = Functions.SearchForLocation(t.Text)

				' A result with no "loc" table gives the zero message, but a "loc" table with zero
				' rows falls to the Else branch: an empty grid is bound and "0" is shown with the
				' many-results text.
				If ds.Tables.Contains("loc") Then

					If ds.Tables("loc").Rows.Count = 1 Then

						' With exactly one match, the typed name is replaced by the id, so
						' WeatherLocation then returns the id.
						t.Text = ds.Tables("loc").Rows(0)("id").ToString
						dg.Visible = False

						Me.Message("<br/><b>" & HttpUtility.HtmlEncode(ds.Tables("loc").Rows(0)("loc_Text").ToString) & "</b>" & Localization.GetString("Results.Selected", WeatherLanguage), False)
						RaiseEvent FoundLocation(t.Text)
					Else
						' The textbox is cleared so that the choice comes from the grid, whose
						' select handler writes the row's id back.
						t.Text = ""
						dg.AutoGenerateColumns = False
						dg.DataSource = ds.Tables("loc")
						dg.DataBind()
						dg.Visible = True
						' For example, three rows give "3" followed by the Results.Many text,
						' shown in the error style.
						Me.Message(ds.Tables("loc").Rows.Count & Localization.GetString("Results.Many", WeatherLanguage), True)
					End If

				Else
					Me.Message("<br/>" & Localization.GetString("Results.Zero", WeatherLanguage), True)
				End If

			End If
		End If

	End Sub

#End Region

	''' <summary>
	''' Does nothing when the "results" child does not exist yet. Error text is wrapped in a
	''' NormalRed font tag, and nothing is encoded here, so callers must encode any data they pass.
	''' </summary>
	Private Sub Message(ByVal sText As String, ByVal IsError As Boolean)
		Dim resultsObject As Object = MyBase.FindControl("results")
		If Not resultsObject Is Nothing Then
			Dim l As Literal
			l = DirectCast(resultsObject, Literal)
			If IsError Then
				l.Text = String.Format("<font class=""NormalRed"">{0}</font>", sText)
			Else
				l.Text = sText
			End If
		End If
	End Sub

	''' <summary>
	''' The IDs given here are the ones every other member of the control looks up with FindControl.
	''' </summary>
	Protected Overrides Sub CreateChildControls()
		Dim tSearch As New TextBox
		Dim lookup As New LinkButton
		Dim locations As New DataGrid
		Dim Selection As New ButtonColumn
		Dim r As New Literal
		Dim c0, c1 As BoundColumn

		With tSearch
			.ID = "tSearch"
			'jump through hoops
			.Attributes.Add("onFocus", String.Format("if (this.value == '{0}') {{this.value='';}}; return true;", Localization.GetString("Search.Text", WeatherLanguage)))
			' The prompt text also acts as a sentinel, which the onFocus script compares against
			' before it clears the box.
			.Text = Localization.GetString("Search.Text", WeatherLanguage)
		End With
		Controls.Add(tSearch)

		With lookup
			.ID = "lookup"
			.CssClass = "WeatherButton"
			.Text = Localization.GetString("Lookup.Text", WeatherLanguage)
			AddHandler .Click, AddressOf Lookup_Click
		End With
		Controls.Add(lookup)

		With Selection
			.ButtonType = ButtonColumnType.LinkButton
			.Text = Localization.GetString("Select.Text", WeatherLanguage)
			.CommandName = "select"
			.HeaderText = String.Empty
		End With

		' Bound to "id"; the select handler reads this column back as Cells(1).
		c0 = New BoundColumn
		With c0
			.DataField = "id"
			.HeaderText = "id"
		End With

		c1 = New BoundColumn
		With c1
			.DataField = "loc_Text"
			.HeaderText = "Area"
		End With

		With locations
			.ID = "locations"
			.Columns.Add(Selection)
			.Columns.Add(c0)
			.Columns.Add(c1)
			AddHandler .ItemCommand, AddressOf Location_ItemCommand
		End With
		Controls.Add(locations)

		With r
			.ID = "results"
		End With
		Controls.Add(r)
	End Sub


	''' <summary>
	''' Writes an anchor whose onclick posts back to this control with the argument "lookup", which
	''' RaisePostBackEvent checks for.
	''' </summary>
	Protected Sub Rendering(ByVal output As HtmlTextWriter)
		output.Write(String.Format("&nbsp;<a id=""{2}"" onclick=""javascript:{0};"" href="""">{1}</a>", Page.GetPostBackEventReference(Me, "lookup"), "Lookup", "Lookup"))
	End Sub

#Region " Utility Procedures"

	Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
		If eventArgument = "lookup" Then
			Dim textboxObj As Object = MyBase.FindControl("tSearch")

		End If
	End Sub

#End Region

#Region " Properties"

	Private _text As String

	<Category("Appearance"), Bindable(True), DefaultValue("")> Property Text() As String
		Get
			Return _text
		End Get
		Set(ByVal Value As String)
			_text = Value
		End Set
	End Property

	Private _location As String

	''' <summary>
	''' Reads and writes straight through to the textbox, so it returns an empty string before the
	''' children exist, and a value set before then is dropped.
	''' </summary>
	Public Property WeatherLocation As String
		Get
			Dim l As String = String.Empty
			If FindControl("tSearch") IsNot Nothing Then
				Dim tSearch As TextBox = DirectCast(FindControl("tSearch"), TextBox)
				l = tSearch.Text
			End If
			Return l
		End Get
		Set(value As String)
			If FindControl("tSearch") IsNot Nothing Then
				Dim tSearch As TextBox = DirectCast(FindControl("tSearch"), TextBox)
				tSearch.Text = value
			End If
		End Set
	End Property

	Private _length As Integer
	Public Property WeatherLength As Integer
		Get
			Return _length
		End Get
		Set(value As Integer)
			_length = value
		End Set
	End Property

	Private _unit As String
	Public Property WeatherUnit As String
		Get
			Return _unit
		End Get
		Set(value As String)
			_unit = value
		End Set
	End Property

	Private _style As String
	Public Property WeatherStyle As String
		Get
			Return _style
		End Get
		Set(value As String)
			_style = value
		End Set
	End Property

	''' <summary>
	''' Kept in view state so it survives postbacks; it falls back to "en-US" when unset.
	''' </summary>
	<Category("Weather Settings"), Bindable(True), DefaultValue(5)> _
	Public Property WeatherLanguage As String
		Get
			Return Me.GetViewState("lang", "en-US")
		End Get
		Set(value As String)
			Me.SetViewState("lang", value)
		End Set
	End Property

#End Region

	Private Sub SetViewState(ByVal Key As String, ByVal Value As String)
		' Keys are prefixed with the control's ID, so ID "s1" and key "lang" give "s1:lang".
		Key = Me.ID & ":" & Key

		If Me.ViewState(Key) Is Nothing Then
			Me.ViewState.Add(Key, Value)
		Else
			Me.ViewState(Key) = Value
		End If
	End Sub

	Private Function GetViewState(ByVal Key As String, ByVal DefaultValue As String) As String
		Key = Me.ID & ":" & Key

		If Me.ViewState(Key) Is Nothing Then Return DefaultValue
		Return Me.ViewState(Key).ToString
	End Function

#Region " Initialisation"

	Protected Overrides Sub OnInit(ByVal e As EventArgs)
		MyBase.OnInit(e)

	End Sub

#End Region

End Class
