' Pairs two Windows Forms controls into one value that is marked serializable.
Namespace ControlPairs

	<System.Serializable>
	Friend Structure ControlPair
		Public FirstControl As System.Windows.Forms.Control
		Public SecondControl As System.Windows.Forms.Control

    End Structure

End Namespace
