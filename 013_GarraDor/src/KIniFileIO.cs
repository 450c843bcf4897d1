/*
 * Reads and writes a Windows INI file. Reads come from an in-memory copy that LoadIniFile parses
 * on first use. Writes and deletions go straight to the file through the Win32
 * WritePrivateProfileString call and, once the copy is loaded, are repeated in the copy so later
 * reads agree. Sections are kept in two parallel lists: _sectionNames[i] names the section whose
 * keys and values are in _itemNames[i]. Setting IniFileName to a different path discards the copy,
 * so the next read loads the new file. Section and key lookups ignore case in the current culture.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace GarraDor
{
	public class KIniFileIO
	{
		/// <summary>
		/// True only after a full parse succeeds; while it is false, SetProfileItem and
		/// DeleteProfileItem skip the cache and change only the file.
		/// </summary>
		private bool _fileLoaded;
		private string _iniFileName;
		private List< string > _sectionNames;
        private List<Dictionary<string, string>> _itemNames;

		[DllImport("KERNEL32.DLL", EntryPoint="WritePrivateProfileString")]
		protected internal static extern bool WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString ,string lpFileName);

		public KIniFileIO()
		{
			_fileLoaded = false;
			_iniFileName = "";
			_sectionNames = new List< string >( 20 );
            _itemNames = new List<Dictionary<string, string>>(20);
		}

		~KIniFileIO()
		{
			Clear();
		}

        public string IniFileName
		{
			get { return _iniFileName; }
			// Clear also empties the file name, which is why the new value is assigned after it.
			set
			{
				if ( _iniFileName != value )
				{
					Clear();
					_iniFileName = value;
				}
			}
		}

        /// <summary>
        /// Falls back to defaultValue when the stored value is missing or empty, and writes the
        /// default back so it appears in the file. A null or empty default returns whatever
        /// GetProfileItem gave.
        /// </summary>
        public string GetProfileItemWithDefault(string sectionName, string keyName, string defaultValue)
        {
            string RetVal = GetProfileItem(sectionName, keyName);
            if (RetVal == null || RetVal.Length == 0)
            {
                if (defaultValue != null && defaultValue.Length > 0)
                {
                    // A file that exists but could not be read keeps its settings.
                    if (_fileLoaded || !File.Exists(_iniFileName))
                        SetProfileItem(sectionName, keyName, defaultValue);
                    RetVal = defaultValue;
                }
            }
            return RetVal;
        }
        /// <summary>
        /// Returns "" when no file is named, the file cannot be read, or the section is absent. A
        /// missing key in a present section returns null, because TryGetValue sets its out value to
        /// null. A value wrapped in double quotes is returned without them, so a value of just two
        /// quote characters becomes empty.
        /// </summary>
        public string GetProfileItem(string sectionName, string keyName)
		{
			string RetVal = "";

			if ( !_fileLoaded )
			{
				// A failed load leaves _fileLoaded false, so the next call tries the file again.
				if ( ! LoadIniFile() )
					return RetVal;
			}

			int sectionIndex = GetSectionIndex( sectionName );
			if ( sectionIndex >= 0 )
			{
                _itemNames[sectionIndex].TryGetValue(keyName, out RetVal);
			}
			if ( RetVal != null && RetVal.Length > 1 )
				if ( RetVal[0] == '"' &&  RetVal[RetVal.Length-1] == '"' )
				{
					RetVal = RetVal.Remove(0, 1);
					RetVal = RetVal.Remove( RetVal.Length - 1 );
				}

			return RetVal;
		}

        private void CheckMakeIniFileWritable()
        {
            if (File.Exists(IniFileName))
            {
                if ( File.GetAttributes(IniFileName).HasFlag(FileAttributes.ReadOnly) )
                {
                    // Setting the attributes to Normal clears every flag, not only ReadOnly, so
                    // the profile API can write to the file.
                    File.SetAttributes(IniFileName, FileAttributes.Normal);
                }
            }
        }
        /// <summary>
        /// Returns false when no file is named; otherwise it returns the result of
        /// WritePrivateProfileString. If the cached value is unchanged, it returns true without
        /// touching the file.
        /// </summary>
        public bool SetProfileItem(string sectionName, string keyName, string value)
		{
			if ( _iniFileName.Length == 0 )
				return false;

            CheckMakeIniFileWritable();

			if ( _fileLoaded )
			{
				int sectionIndex = GetSectionIndex( sectionName );
				if ( sectionIndex >= 0 )
				{
                    string itemTemp = string.Empty;
                    if (!_itemNames[sectionIndex].TryGetValue(keyName, out itemTemp))
                    {
                        _itemNames[sectionIndex].Add(keyName, value);
                    }
                    else if (itemTemp != value)
                    {
                        // replacement needed
                        _itemNames[sectionIndex][keyName] = value;
                    }
                    else
                    {
                        // no change needed
                        return true;
                    }
				}
				else
				{
					// A section not yet in the cache is appended to both lists at the same index,
					// which keeps them parallel.
					_sectionNames.Add( sectionName );
					sectionIndex = _sectionNames.Count - 1;
                    // Keys compare case-insensitively in the current culture, as section lookup in
                    // GetSectionIndex does.
                    _itemNames.Add(new Dictionary<string, string>(20, StringComparer.CurrentCultureIgnoreCase));
                    _itemNames[sectionIndex].Add(keyName, value);
                }
            }
			return WritePrivateProfileString( sectionName, keyName, value, _iniFileName );
		}

        /// <summary>
        /// Passing a null value to WritePrivateProfileString removes the key from the file. When
        /// the cache is loaded and the section or key is already absent, it returns true without
        /// writing.
        /// </summary>
        public bool DeleteProfileItem( string SectionName, string KeyName )
		{
			if ( _iniFileName.Length == 0 )
				return false;

            CheckMakeIniFileWritable();

			if ( _fileLoaded )
			{
				int sectionIndex = GetSectionIndex( SectionName );
				if ( sectionIndex == -1 )
					return true;
                if (!_itemNames[sectionIndex].ContainsKey(KeyName))
                {
					return true;
                }
                _itemNames[sectionIndex].Remove(KeyName);
			}
			return WritePrivateProfileString( SectionName, KeyName, null, _iniFileName );
		}

        /// <summary>
        /// Leaves the object with no file name, so IniFileName must be set again before any read or
        /// write.
        /// </summary>
        public void Clear()
		{
			_fileLoaded = false;
		    _sectionNames.Clear();
            foreach(var elem in _itemNames)
            {
                elem.Clear();
            }
			_itemNames.Clear();
			_iniFileName = string.Empty;
		}

		private bool LoadIniFile()
		{
			int sectionIndex = -1;
			TextReader iniReader = null;

			if ( _iniFileName.Length == 0 )
				return false;

			try
			{
				// Encoding.Default means the system ANSI code page. On an exception the reader is
				// closed, the cache emptied, and _fileLoaded stays false.
				iniReader = new StreamReader( _iniFileName, System.Text.Encoding.Default );

				while ( iniReader.Peek() >= 0 )
				{
					// Trailing whitespace is removed but leading whitespace is not, so an indented
					// header is not read as a section. Lines of one character or fewer are
					// skipped.
					string line = iniReader.ReadLine().TrimEnd();
					int length = line.Length;
					if ( length > 1 )
					{
						if ( ( length > 2 ) &&
							( line[0] == '[' ) &&
							( line[length - 1] == ']') )
						{
							// A new slot opens only when the current section holds items. An empty
							// section's slot is reused and renamed by the next header, so empty
							// sections are not kept.
							if ( ( sectionIndex < 0 ) || ( _itemNames[sectionIndex].Count > 0 ) )
							{
								sectionIndex++;
							}
							line = line.Remove( 0, 1 );
							// After the '[' is removed, the closing bracket sits at length-2:
							// "[Main]" becomes "Main]" and then "Main".
							line = line.Remove( ( length-2 ), 1 );
                            if (_sectionNames.Count == sectionIndex)
                            {
                                _sectionNames.Add(line);
                            }
                            else
                            {
                                // update that section's name
                                _sectionNames[sectionIndex] = line;
                            }
                            if (_itemNames.Count == sectionIndex)
                            {
                                _itemNames.Add(new Dictionary<string, string>(20, StringComparer.CurrentCultureIgnoreCase));
                            }
                        }
						else
						{
							// Lines starting with ';' are comments. Key lines before any header
							// are ignored, and a line counts as a key only if '=' follows at least
							// one character.
							if ( line[0] != ';' )
							{
								if ( sectionIndex >= 0 )
								{
									int separatorPos = line.IndexOf('=');
									if (  separatorPos >= 1 )
									{
										String item = line.Remove( separatorPos );
										String nameValue = line.Remove( 0, separatorPos+1 );
                                        // The first of a key repeated in a section is kept, as the
                                        // profile API reads it. Key and value are not trimmed.
                                        if (!_itemNames[sectionIndex].ContainsKey(item))
                                            _itemNames[sectionIndex].Add(item, nameValue);
                                    }

                                }
							}
						}
					}
				}

				iniReader.Close();
				_fileLoaded = true;
			}
			catch( Exception )
			{
				iniReader?.Close();
				_sectionNames.Clear();
				_itemNames.Clear();
				return false;
			}

			return true;
		}

		/// <summary>
		/// Linear search for the first matching name; -1 means the section is not cached.
		/// </summary>
		private int GetSectionIndex( string sectionName )
		{
			for ( int i = 0; i < _sectionNames.Count; i++ )
			{
				if ( string.Equals( _sectionNames[ i ], sectionName, StringComparison.CurrentCultureIgnoreCase ) )
				{
					return i;
				}
			}
			return -1;
		}
	}
}
