namespace Zenvitor.Infrastructure.OptionSet
{
    /// <summary>
    /// Describes an Option's value type.
    /// </summary>
    public enum OptionValueType
    {
        /// <summary>
        /// Option has no value, e.g. "/help".
        /// </summary>
        None,

        /// <summary>
        /// Optional value, e.g. "-nameN" or "-name" or "-name:X" or "-name:"
        /// </summary>
        Optional,

        /// <summary>
        ///     Required value, e.g. "-name:X"
        /// </summary>
        Required
    }
}
