/*
 * Holds a file path, the template name given with it, and the file name part of the path, which is
 * worked out once at construction.
 */
namespace SimpleCoversheet.Controls
{
	public class CFileData
	{
		#region Fields (3) 

		private string m_sFileName;
		private string m_sFileNameShort;
		private string m_sTemplateName;

		#endregion Fields 

		#region Constructors (1) 

		public CFileData(string fileName, string templateName)
		{
			m_sFileName = fileName;
			m_sTemplateName = templateName;

			// If GetFileName throws on the path, the exception is swallowed and FileNameShort
			// stays null, while FileName and Name are still set.
			try 
			{
				m_sFileNameShort = System.IO.Path.GetFileName(m_sFileName);
			} 
			catch 
			{
				//do nothing
			}
		}

		#endregion Constructors 

		#region Properties (3) 

		public string FileName
		{
			get { return m_sFileName;}
		}

		public string FileNameShort
		{
			get { return m_sFileNameShort; }
		}

		public string Name
		{
			get { return m_sTemplateName; }
		}

		#endregion Properties 
	}
}
