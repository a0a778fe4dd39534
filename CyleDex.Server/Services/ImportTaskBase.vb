' Tracks the entity an import currently writes to, together with the extension DAL for that
' entity. The constructor starts with the DAL for the request's entity, and LoadEntity sets
' Entity. PushTarget saves the current pair on a stack and switches to a nested entity, and
' PopTarget restores the saved pair. Calls must therefore be paired in last-in, first-out order.
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports Jade.Server.Services.Tasks
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Extensions

Namespace Services
	Friend MustInherit Class ImportTaskBase
		Inherits ServiceTask

		'*****************************************************************************************************
		' Variables
		'*****************************************************************************************************

		Friend DAL As ExtensionDAL
		Friend Entity As EntityBase
		Private ReadOnly TargetStack As Lazy(Of Stack(Of Target))

		'*****************************************************************************************************
		' Constructors
		'*****************************************************************************************************

		<SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
		Protected Sub New(entityID As Integer)
			' The stack is created on first use, without thread-safe initialization.
			TargetStack = New Lazy(Of Stack(Of Target))(False)
			' The DAL comes from the current extension session for the request's entity, before
			' Entity itself is loaded.
			DAL = ExtensionSession.GetCurrent().GetDAL(entityID)
		End Sub

		'*****************************************************************************************************
		' Internal Methods
		'*****************************************************************************************************

		Protected Sub LoadEntity(entID As Integer)
			Entity = EntityBase.Load(entID)
			If (Entity Is Nothing) Then Throw New TranslationException("Entity ID {0} not found.", entID)
		End Sub

		Friend Sub PushTarget(ent As EntityBase)
			' The current pair is saved before the switch, so PopTarget can restore it exactly.
			TargetStack.Value.Push(New Target(Entity, DAL))
			Entity = ent
			DAL = ExtensionSession.GetCurrent().GetDAL(ent.Id)
		End Sub

		Friend Sub PopTarget()
			' Must follow a matching PushTarget. Stack.Pop throws InvalidOperationException when
			' the stack is empty.
			Dim tgt = TargetStack.Value.Pop()
			DAL = tgt.DAL
			Entity = tgt.Entity
		End Sub

		'*****************************************************************************************************
		' Target
		'*****************************************************************************************************

		Private NotInheritable Class Target
			Friend Property DAL As ExtensionDAL
			Friend Property Entity As EntityBase

			Friend Sub New(entity As EntityBase, dal As ExtensionDAL)
				Me.DAL = dal
				Me.Entity = entity
			End Sub

		End Class

	End Class

End Namespace
