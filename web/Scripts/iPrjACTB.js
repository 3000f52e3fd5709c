// Client script of the project autocomplete picker (iProjectPickerACTB), loaded through the
// AdvAutoCompleteTextBox's ScriptPath just before that control's own script. The control's script
// creates the client object (actb_<ClientID> with GetValue(), AddNewBtn and ViewBtn), fetches the
// suggestions from the page itself (?__ACTB=<UniqueID>&__ACTBQ=<typed text>) and shows or hides the
// view button on a pick; iProjectPickerACTB then sets AddNewBtn/ViewBtn (AppendScript) and reads
// GetValue() in the view button's URL. Nothing more is needed on the client.
