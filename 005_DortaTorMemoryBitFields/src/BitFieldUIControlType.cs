namespace DortaTor.Memory.BitFields
{
    /// <summary>
    /// The control that shows a bit field.
    /// </summary>
    public enum BitFieldUIControlType
    {
        None,
        Button,
        CheckBox,
        ComboBox,
        TextBox
    }
}
