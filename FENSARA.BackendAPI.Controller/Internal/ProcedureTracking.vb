' Keeps track of which procedures are currently open and offers a list of objects that can be
' searched by title. SingleProcedure holds one shared list of name and visibility pairs. Register
' starts a procedure through the managed entry point and records it only when that call returns
' zero. Release ends it the same way, removes the record on zero and then closes the input step.
' RegisterCursor and ReleaseCursor record the inner procedure name as a hidden entry without any
' start or end call, while ProcedureInstanceCollection wraps an ArrayList and finds items by their
' ToString text.
Option Explicit On

Imports System
Imports System.Collections

Namespace Internal

#Region " Procedure Instance Tracking "
	Friend Class SingleProcedure

		''' <summary>
		''' Selects which registry entries Items returns: Explicit for visible ones, Implicit for
		''' hidden ones, All for every one. Inside this class the name Type means this enum, not
		''' System.Type.
		''' </summary>
		Public Enum [Type]
			[Explicit]
			[Implicit]
			[All]
		End Enum

		''' <summary>
		''' Shared by every caller in the process; the same name can be held twice, once visible and
		''' once hidden, because entries match on both fields.
		''' </summary>
		Private Shared registry As New List(Of ProcedureHandle)

		Private Structure ProcedureHandle
			''' <summary>
			''' Entries built with only a name are visible.
			''' </summary>
			Public Sub New(name as [String])
				Me.Name = name
				Me.Visible = True
			End Sub
			Public Sub New(name As [String], visible as Boolean)
				Me.Name = name
				Me.Visible = visible
			End Sub

			Public Property Name() As [String]
			Public Property Visible() As [Boolean]

			Public Overrides Function Equals(obj As [Object]) As [Boolean]
				If obj Is Nothing Then
					Return False
				End If

				If Not Me.GetType().Equals(obj.GetType()) Then
					Return False
				End If

				Return Me.Equals(CType(obj, ProcedureHandle))
			End Function

			Public Overloads Function Equals(obj As ProcedureHandle) As [Boolean]
				Return Name = obj.Name And Visible = obj.Visible
			End Function
		End Structure

		''' <summary>
		''' Returns the native result code, where 0 means success. A pair that is already registered
		''' is skipped and returns 0 without the native start call, so a repeated call does not
		''' start the procedure twice.
		''' </summary>
		Public Shared Function Register(name as [String], visible as [Boolean]) As Integer
			Dim rc As Integer = 0
			If False = Contains(name, visible) Then
				rc = DotNetInvokeFensara.StartProcedureManaged(name)
				If rc = 0 Then
					registry.Add(New ProcedureHandle(name, visible))
				End If
			End If
			Return rc
		End Function
		Public Shared Function Contains(name as [String], visible as [Boolean]) As [Boolean]
			For Each s As ProcedureHandle In registry
				If s.Equals(New ProcedureHandle(name, visible)) Then
					Return True
				End If
			Next
			Return False
		End Function
		Public Shared ReadOnly Property Count() As Integer
			Get
				Return registry.Count
			End Get
		End Property

		Public Shared ReadOnly Property Items(TOption as Type) As String()
			Get
				Dim names As New ArrayList()
				For Each p As ProcedureHandle In registry
					If TOption = Type.Explicit And p.Visible Then
						names.Add(p.Name)
					ElseIf TOption = Type.Implicit And Not p.Visible Then
						names.Add(p.Name)
					ElseIf TOption = Type.All Then
						names.Add(p.Name)
					End If
				Next
				' Names come out in registration order: registering A visible and then B hidden
				' gives {A} for Explicit, {B} for Implicit and {A, B} for All.
				Return CType(names.ToArray(GetType([String])), String())
			End Get
		End Property

		''' <summary>
		''' The native end call is given no name. The record is removed only on a zero result, but
		''' CloseIn runs whether or not that call succeeded.
		''' </summary>
		Public Shared Function Release(name As [String], visible As [Boolean]) As Integer
			Dim rc As Integer = 0
			If Contains(name, visible) Then
				rc = DotNetInvokeFensara.EndProcedureManaged()
				If rc = 0 Then
					registry.Remove(New ProcedureHandle(name, visible))
				End If
				Datastep.CloseIn()
			End If
			Return rc
		End Function

		''' <summary>
		''' Adds the entry without the native start. Drop it with ReleaseCursor, because Release
		''' would also call the native end for it.
		''' </summary>
		Public Shared Sub RegisterCursor()
			If False = Contains(Processor.INNER_PROCEDURE_NAME, False) Then
				registry.Add(New ProcedureHandle(Processor.INNER_PROCEDURE_NAME, False))
			End If
		End Sub
		Public Shared Sub ReleaseCursor()
			If True = Contains(Processor.INNER_PROCEDURE_NAME, False) Then
				registry.Remove(New ProcedureHandle(Processor.INNER_PROCEDURE_NAME, False))
			End If
		End Sub

	End Class

#End Region

#Region " Procedure Instance Tracking "
	Class ProcedureInstanceCollection
		Private _collection As New ArrayList()

		''' ========================================================================
		''' <summary>Support for array subscripting by ordinal.</summary>
		''' -------------------------------------------------------------------------
		Public Default Property Item(ByVal index As Integer) As Object
			Get
				Return _collection(index)
			End Get
			Set(ByVal value As Object)
				_collection(index) = value
			End Set
		End Property

		''' <summary>
		''' Title lookups return the first item whose ToString text equals title, or Nothing if none
		''' does. This overload also needs the exact runtime type, so subclasses do not match.
		''' </summary>
		Public Default ReadOnly Property Item(ByVal title As String, ByVal type As System.Type) As Object
			Get
				Return FindByTitle(title, type)
			End Get
		End Property

		Public Default ReadOnly Property Item(ByVal title As String) As Object
			Get
				Return FindByTitle(title)
			End Get
		End Property

		Public ReadOnly Property Count() As Integer
			Get
				Return _collection.Count
			End Get
		End Property

		Public Function Contains(ByVal title As String) As Boolean
			If FindByTitle(title) IsNot Nothing Then
				Return True
			End If

			Return False
		End Function

		Public Function Contains(ByVal title As String, ByVal type As System.Type) As Boolean
			If FindByTitle(title, type) IsNot Nothing Then
				Return True
			End If

			Return False
		End Function

		''' <summary>
		''' Matches by the item's own Equals, not by title.
		''' </summary>
		Public Function Contains(ByRef obj As Object) As Boolean
			Return _collection.Contains(obj)
		End Function

		Public Function Add(ByRef value As Object) As Integer
			Return _collection.Add(value)
		End Function

		Public Sub Insert(ByVal index As Integer, ByRef value As Object)
			_collection.Insert(index, value)
		End Sub

		''' <summary>
		''' Removes only the first equal item and does nothing if none is present.
		''' </summary>
		Public Sub Remove(ByRef obj As Object)
			_collection.Remove(obj)
		End Sub

		Private Function FindByTitle(ByVal title As String) As Object
			For Each obj As Object In _collection
				If obj.ToString().Equals(title) Then
					Return obj
				End If
			Next

			Return Nothing
		End Function

		Private Function FindByTitle(ByVal title As String, ByVal type As System.Type) As Object
			For Each obj As Object In _collection
				If obj.GetType().Equals(type) And obj.ToString().Equals(title) Then
					Return obj
				End If
			Next

			Return Nothing
		End Function
	End Class

#End Region

End Namespace
