''' <summary>
''' A ListBox holding text entries, each optionally paired with an id in IdElementi, which is keyed
''' by the entry's displayed text. Public members called off the UI thread re-enter themselves
''' through Invoke. Letter keys build a type-ahead buffer that picks the first matching entry. Left
''' and Right move a cursor through the selected entry's text and pass each character to the speech
''' object; every selection change resets that cursor. Errors are logged and shown in a dialog, and
''' most handlers then close the application.
''' </summary>
Class WGLista
	Inherits ListBox

	''' <summary>
	''' Index into elementocorrente of the character last read with Left or Right.
	''' </summary>
	Private posizionecarattere As Integer
	''' <summary>
	''' Shared instance from GetInstance; its LeggiCarattere receives each character the cursor
	''' moves to.
	''' </summary>
	Private lettura As sintesivocale = sintesivocale.GetInstance
	Private attivaselezione As Boolean = False
	''' <summary>
	''' False until the first entry is added after construction or pulisci; that first add selects
	''' row 0.
	''' </summary>
	Private seleziona As Boolean = False
	Private WriteLog As New Logger
	''' <summary>
	''' When True, OttieniElementiSelezionati returns the ids of all entries whatever is selected;
	''' Space clears it through IsInputKey.
	''' </summary>
	Public selezionatotale As Boolean
	''' <summary>
	''' Because the key is the display text, two entries with the same text share one id, and the
	''' last add wins; entries added without an id have no key and are skipped by the lookups.
	''' </summary>
	Friend IdElementi As New Dictionary(Of String, String)
	''' <summary>
	''' Text of the selected entry at the last selection change; it keeps the old text when the
	''' selection is cleared.
	''' </summary>
	Private elementocorrente As String
	''' <summary>
	''' Letters typed within one second of each other; together with lastKeyPressTime it drives
	''' SelezionaVoceConLettera.
	''' </summary>
	Private searchBuffer As String = ""
	Private lastKeyPressTime As DateTime = DateTime.MinValue

	Public Sub New()
		MyBase.New()
		Try
			' Keeps the family of the control's current font and sets the size to 30 points.
			MyBase.Font = New Font(Font.FontFamily, 30)
		Catch ex As Exception
			WriteLog.ScriviLog(ex.Message & ex.StackTrace)
			Dim msg As New TalteLor(False)
			msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
			msg.ShowDialog()
			Application.DoEvents()
			Application.Exit()
		End Try
	End Sub
	Public Sub AggiungiElemento(ByVal elemento As String, Optional id As String = "")
		If Me.InvokeRequired Then
			Me.Invoke(New Action(Of String, String)(AddressOf AggiungiElemento), elemento, id)
		Else
			Try
				Items.Add(elemento)
				If id <> "" Then
					' Overwrites any earlier id for the same text: adding "Roma" with id "1" and
					' then "Roma" with id "2" maps both rows to "2".
					IdElementi(elemento) = id
				End If
				If seleziona = False Then
					' Setting the index raises OnSelectedIndexChanged, which fills
					' elementocorrente, so the cursor keys work from the first add.
					SelectedIndex = 0
					Me.Focus()
					seleziona = True
				End If

			Catch ex As Exception
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If


	End Sub

	''' <summary>
	''' Returns ids, not entry texts; on error it returns Nothing, so callers must check for it.
	''' </summary>
	Public Function OttieniElementiSelezionati() As List(Of String)


		If Me.InvokeRequired Then
			OttieniElementiSelezionati = DirectCast(Me.Invoke(New Func(Of List(Of String))(AddressOf OttieniElementiSelezionati)), List(Of String))
		Else
			Try
				Dim idSelezionati As New List(Of String)

				' Select-all mode walks every entry in list order and ignores SelectedItems.
				If selezionatotale = True Then
					For Each elementotot As String In Items
						If IdElementi.ContainsKey(elementotot) Then
							idSelezionati.Add(IdElementi(elementotot))
						End If
					Next
					Return idSelezionati
				End If
				For Each elemento As String In SelectedItems
					If IdElementi.ContainsKey(elemento) Then
						idSelezionati.Add(IdElementi(elemento))
					End If
				Next
				Return idSelezionati
			Catch ex As Exception
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
				msg.ShowDialog()

				Return Nothing
			End Try
		End If
	End Function

	Public Function OttieniIdElementoSelezionato() As String
		If Me.InvokeRequired Then
			OttieniIdElementoSelezionato = CStr(Me.Invoke(New Func(Of String)(AddressOf OttieniIdElementoSelezionato)))
		Else
			Try
				' The index check comes first because SelectedItem is Nothing when no row is
				' selected.
				If SelectedIndex >= 0 AndAlso IdElementi.ContainsKey(SelectedItem.ToString()) Then
					Return IdElementi(SelectedItem.ToString())
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
				msg.ShowDialog()
				Return String.Empty
			End Try

		End If

	End Function
	Public Sub CambiaFont(ByVal fontName As String, ByVal fontSize As Single)
		If Me.InvokeRequired Then
			Me.Invoke(New Action(Of String, Single)(AddressOf CambiaFont), fontName, fontSize)
		Else
			Try
				MyBase.Font = New Font(fontName, fontSize)
			Catch ex As Exception
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If

	End Sub
	Private Sub SelezionaVoceConLettera(ByVal lettera As Char)
		Try
			If Me.InvokeRequired Then
				Me.Invoke(New Action(Of Char)(AddressOf SelezionaVoceConLettera), lettera)
			Else
				Dim currentTime As DateTime = DateTime.Now

				' Example: "R" then "O" within a second gives "RO", which selects the first entry
				' starting with "ro"; after a longer pause the buffer restarts from the new
				' letter.
				If (currentTime - lastKeyPressTime).TotalMilliseconds > 1000 Then
					searchBuffer = ""
				End If

				searchBuffer &= lettera
				lastKeyPressTime = currentTime

				' The first match in list order wins; if nothing matches, the selection stays as
				' it is but the letter remains in the buffer.
				For Each item As String In Items
					If item.StartsWith(searchBuffer, StringComparison.OrdinalIgnoreCase) Then
						SelectedItem = item
						Me.Focus()
						Return
					End If
				Next

			End If
		Catch ex As Exception
			WriteLog.ScriviLog(ex.Message & ex.StackTrace)
			Dim msg As New TalteLor(False)
			msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
			msg.ShowDialog()
			Application.DoEvents()
			Application.Exit()
		End Try


	End Sub

	Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
		Try


			If keyData = Keys.Space Then

				If selezionatotale = True Then
					selezionatotale = False
					' Returning True makes Space count as an input key for the control, and the
					' same press ends select-all mode.
					Return True
				End If

			End If

			Return MyBase.IsInputKey(keyData)
		Catch ex As Exception
			WriteLog.ScriviLog(ex.Message & ex.StackTrace)
			Dim msg As New TalteLor(False)
			msg.Messaggio("Si è verificato un errore: " & ex.Message)
			msg.ShowDialog()
			Application.DoEvents()
			Application.Exit()
			Return False
		End Try

	End Function

	Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
		' The base call runs first, so KeyDown subscribers see the key before the cursor moves.
		MyBase.OnKeyDown(e)
		Try
			If e.KeyCode = Keys.Right Then
				e.Handled = True
				' The cursor stops on the last character: for "Roma" it ranges over 0 to 3, and
				' Right at 3 reads nothing.
				If elementocorrente IsNot Nothing AndAlso posizionecarattere < elementocorrente.Length - 1 Then
					posizionecarattere += 1
					lettura.LeggiCarattere(caratterecorrente())
				End If

			ElseIf e.KeyCode = Keys.Left Then
				e.Handled = True
				If posizionecarattere > 0 Then
					posizionecarattere -= 1
					lettura.LeggiCarattere(caratterecorrente())
				End If

			End If
			' Only the letter keys search: the codes of function keys and keypad digits are those of
			' lowercase letters.
			If e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z Then
				' ChrW of the key code gives the uppercase letter, and the matching ignores case.
				SelezionaVoceConLettera(ChrW(e.KeyCode))
			End If
		Catch ex As Exception
			WriteLog.ScriviLog(ex.Message & ex.StackTrace)
			Dim msg As New TalteLor(False)
			msg.Messaggio("Si è verificato un errore: " & ex.Message & ex.StackTrace)
			msg.ShowDialog()
			Application.DoEvents()
			Application.Exit()
		End Try
	End Sub
	Public Sub pulisci()
		If Me.InvokeRequired Then
			Me.Invoke(New Action(AddressOf pulisci))
		Else
			Try
				' The ids go with their entries.
				If Items.Count > 0 Then
					Items.Clear()
					IdElementi.Clear()
					' Resetting the flag lets the next AggiungiElemento select row 0 again.
					seleziona = False
				End If
			Catch ex As Exception
				' Under a debugger the exception propagates instead of being logged and ending the
				' program.
				If Debugger.IsAttached Then Throw
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If

	End Sub

	''' <summary>
	''' Each call flips between single selection and MultiSimple, and attivaselezione records which
	''' one is set.
	''' </summary>
	Public Sub AbilitaSelezione()
		If Me.InvokeRequired Then
			Me.Invoke(New Action(AddressOf AbilitaSelezione))
		Else
			Try
				If SelectionMode = SelectionMode.One Then
					SelectionMode = SelectionMode.MultiSimple
					attivaselezione = True
				Else
					SelectionMode = SelectionMode.One
					attivaselezione = False
				End If
			Catch ex As Exception
				If Debugger.IsAttached Then Throw
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If

	End Sub

	''' <summary>
	''' Both branches leave the list in single selection; if it is already single and the flag is
	''' False, nothing changes.
	''' </summary>
	Public Sub disattivaselezione()
		If Me.InvokeRequired Then
			Me.Invoke(New Action(AddressOf disattivaselezione))
		Else

			Try
				If attivaselezione = True Then
					attivaselezione = False
					SelectionMode = SelectionMode.One
				Else
					If SelectionMode = SelectionMode.MultiSimple Then
						SelectionMode = SelectionMode.One
						attivaselezione = False
					End If
				End If
			Catch ex As Exception
				If Debugger.IsAttached Then Throw
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If

	End Sub

	''' <summary>
	''' Returns Nothing, which for Char is the character with code 0, when no row is selected or the
	''' cursor lies outside the text.
	''' </summary>
	Private Function caratterecorrente() As Char
		Try
			If SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count Then

				If posizionecarattere >= 0 AndAlso posizionecarattere < elementocorrente.Length Then
					Return elementocorrente(posizionecarattere)
				End If
			End If

			Return Nothing
		Catch ex As Exception
			WriteLog.ScriviLog(ex.Message & ex.StackTrace)
			Dim msg As New TalteLor(False)
			msg.Messaggio("Si è verificato un errore: " & ex.Message)
			msg.ShowDialog()
			Application.DoEvents()
			Application.Exit()
			Return Nothing
		End Try
	End Function


	Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
		MyBase.OnSelectedIndexChanged(e)
		Try
			If SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count Then
				elementocorrente = Items(SelectedIndex).ToString()
				' Each newly selected entry is read from its first character.
				posizionecarattere = 0
			End If
		Catch ex As Exception
			WriteLog.ScriviLog(ex.Message & ex.StackTrace)
			Dim msg As New TalteLor(False)
			msg.Messaggio("Si è verificato un errore: " & ex.Message)
			msg.ShowDialog()
			Application.DoEvents()
			Application.Exit()
		End Try
	End Sub

	Public Function ultimoelementoselezionato() As Integer
		If Me.InvokeRequired Then
			ultimoelementoselezionato = CInt(Me.Invoke(New Func(Of Integer)(AddressOf ultimoelementoselezionato)))
		Else
			Try
				' Returns -1 when entries exist but none is selected, and when there are none.
				If Items.Count > 0 Then
					Return SelectedIndex
				End If
				Return -1

			Catch ex As Exception
				If Debugger.IsAttached Then Throw
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If
	End Function

	''' <summary>
	''' With no entries the call does nothing; an index of -1 clears the selection, and an index
	''' beyond the last row raises ArgumentOutOfRangeException, which is logged and shown without
	''' closing the application.
	''' </summary>
	Public Sub selezionaitem(ByVal indice As Integer)
		If Me.InvokeRequired Then
			Me.Invoke(New Action(Of Integer)(AddressOf selezionaitem), indice)
		Else
			Try
				If Items.Count > 0 Then
					SelectedIndex = indice
				End If

			Catch ex As ArgumentOutOfRangeException
				If Items.Count = 0 Then
					SelectedIndex = 0
				Else
					WriteLog.ScriviLog(ex.Message & ex.StackTrace)
					Dim msg As New TalteLor(False)
					msg.Messaggio("Si è verificato un errore: " & ex.Message)
					msg.ShowDialog()
				End If

			Catch ex As Exception
				If Debugger.IsAttached Then Throw
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()

			End Try
		End If

	End Sub

	''' <summary>
	''' True once any entry has been added with a non-empty id since the last clear.
	''' </summary>
	Public Function IdPresenti() As Boolean
		If Me.InvokeRequired Then
			Return CBool(Me.Invoke(New Func(Of Boolean)(AddressOf IdPresenti)))
		Else
			Try
				If IdElementi.Count > 0 Then
					Return True
				Else
					Return False
				End If
			Catch ex As Exception
				If Debugger.IsAttached Then Throw
				WriteLog.ScriviLog(ex.Message & ex.StackTrace)
				Dim msg As New TalteLor(False)
				msg.Messaggio("Si è verificato un errore: " & ex.Message)
				msg.ShowDialog()
				Application.DoEvents()
				Application.Exit()
			End Try
		End If
	End Function
	''' <summary>
	''' Has no Invoke or handler: a bad index throws ArgumentOutOfRangeException, and an entry
	''' without an id throws KeyNotFoundException.
	''' </summary>
	Public Function ottienielementoindice(ByVal i As Integer) As String
		Dim elemento As String = Items(i).ToString()
		Return IdElementi(elemento)
	End Function
End Class
''' <summary>
''' Carries one character as the data of an event.
''' </summary>
Friend Class CharEventArgs
	Inherits EventArgs

	Public Property Carattere As Char

	Public Sub New(ByVal valoreCarattere As Char)
		Me.Carattere = valoreCarattere
	End Sub
End Class
