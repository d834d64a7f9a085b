Imports System.ComponentModel

Namespace Components

    Friend Class ContainerComponent
        Inherits Component

        Private components As IContainer

        <DebuggerNonUserCode()> _
        Public Sub New(ByVal Container As IContainer)
            ' Chaining to the parameterless constructor first creates the inner container before
            ' registering with the given one, which will then dispose this component.
            MyClass.New()
            Container.Add(Me)
        End Sub

        <DebuggerNonUserCode()> _
        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        <DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Owned child components are disposed only on explicit disposal, not from a finalizer.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        <DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
        End Sub

    End Class

End Namespace
