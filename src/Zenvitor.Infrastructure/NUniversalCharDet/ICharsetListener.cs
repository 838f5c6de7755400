namespace Zenvitor.Infrastructure.NUniversalCharDet
{
	/// <summary>
    /// Receives notification of charset is found or determined.
	/// </summary>
	public interface ICharsetListener
	{
        /// <summary>
        /// Reports a charset after it has been either found or determined.
        /// </summary>
        /// <param name="charset">The encoding charset, i.e. "UTF-8"</param>
		void Report(string charset);
	}
}
