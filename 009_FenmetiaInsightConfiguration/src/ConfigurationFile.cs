#define TRACE

using System;
using System.Diagnostics;
using System.IO;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
  /// <summary>
  /// Represents a Configuration File in Insight
  /// </summary>
  public class ConfigurationFile
  {

    #region Fields
    /// <summary>
    /// Null when the instance was built from a stream, so Load and Save then use the stream instead
    /// of a path.
    /// </summary>
    private FileInfo _fileInfo;
    /// <summary>
    /// Set only by the stream constructor; Load and Save both read or write this stream instead of
    /// the file when it is set.
    /// </summary>
    private Stream _stream;
    private string _fileContents;
    private RootInfo _RootInfo;

    #endregion

    #region Properties

    public RootInfo RootInfo
    {
      get
      {
        return _RootInfo;
      }
      set
      {
        _RootInfo = value;
      }
    }

    /// <summary>
    /// Gets the raw contents of the configuration file as a string
    /// </summary>
    public string FileContents
    {
      get
      {
        if (_fileContents != null) return _fileContents; else return null;
      }
    }

    /// <summary>
    /// Gets the name of the configuration File
    /// </summary>
    public string FileName
    {
      get
      {
        if (_fileInfo != null) return _fileInfo.Name; else return null;
      }
    }

    /// <summary>
    /// Gets or sets the full name of the configuration file
    /// </summary>
    internal string FullName
    {
      get
      {
        if (_fileInfo != null) return _fileInfo.FullName; else return null;
      }
      set
      {
        if (_fileInfo == null || !_fileInfo.FullName.Equals(value, StringComparison.OrdinalIgnoreCase))
        {
          _fileInfo = new FileInfo(value);
        }
      }
    }
    #endregion

    #region Constructors

    /// <summary>
    /// Creates a new ConfigurationFile by specifying a fileName
    /// </summary>
    public ConfigurationFile(string fileName)
      : this(new FileInfo(fileName), true)
    {
    }

    /// <summary>
    /// Creates a new ConfigurationFile by specifying a fileName and indicating whether the class should load the file contents as a string
    /// </summary>
    public ConfigurationFile(string fileName, bool loadFileContents)
      : this(new FileInfo(fileName), loadFileContents)
    {
    }

    /// <summary>
    /// Creates a new ConfiguraitonFile by specifying a FileInfo object for the configuration file.
    /// </summary>
    /// <param name="loadFileContents">When True, the raw contents of the file are loaded into the class</param>
    public ConfigurationFile(FileInfo sourceFile, bool loadFileContents)
    {
      this.RootInfo = new RootInfo();
      this._fileInfo = sourceFile;
      if (loadFileContents) SetFileContents(sourceFile);
    }

    /// <summary>
    /// Creates a new ConfiguraitonFile by specifying a stream for the configuration file.
    /// </summary>
    public ConfigurationFile(Stream stream)
    {
      this.RootInfo = new RootInfo();
      // The stream has been read to its end here, so Load rewinds it before reading.
      this._stream = stream;

      // Copies into a memory stream so the contents can be read without disposing the caller's
      // stream; the reader closes only the copy.
      using (MemoryStream ms = new MemoryStream())
      {
        stream.CopyTo(ms);
        ms.Seek(0, SeekOrigin.Begin);
        SetFileContents(ms);
      }

    }

    #endregion

    #region File Handling

    private void SetFileContents(FileInfo file)
    {
      // A missing file only writes a trace line, which leaves FileContents null rather than
      // throwing.
      if (file.Exists) SetFileContents(file.OpenRead());
      else Trace.WriteLine(string.Format("{0} - File does not exist", file.FullName));
    }

    private void SetFileContents(Stream stream)
    {
      using (StreamReader reader = new StreamReader(stream))
      {
        _fileContents = reader.ReadToEnd();
      }
    }

    public void Load()
    {
      StreamReader sReader = null;
      try
      {
        if (_stream != null) { _stream.Seek(0, SeekOrigin.Begin); sReader = new StreamReader(_stream); }
        else sReader = new StreamReader(_fileInfo.FullName);

        XmlSerializer mySerializer = new XmlSerializer(typeof(RootInfo));

        // Reads the raw text first, which leaves the reader at the end; it must be reset before
        // deserializing or the serializer sees no input.
        _fileContents = sReader.ReadToEnd();
        sReader = StreamReader_Reset.Reset(sReader);
        this.RootInfo = (RootInfo)mySerializer.Deserialize(sReader);
      }
      finally
      {
        // Closing the reader also closes the underlying stream, so only a reader over the file is
        // closed; a caller's stream stays open.
        if (sReader != null && _stream == null) sReader.Close();
      }
    }

    public void Save()
    {
      StreamWriter sWriter = null;
      try
      {
        // Rewinds and truncates the stream so earlier content is replaced.
        if (_stream != null) { _stream.Seek(0, SeekOrigin.Begin); _stream.SetLength(0); sWriter = new StreamWriter(_stream); }
        else sWriter = new StreamWriter(_fileInfo.FullName);

        XmlSerializer mySerializer = new XmlSerializer(typeof(RootInfo));
        mySerializer.Serialize(sWriter, this.RootInfo);
      }
      finally
      {
        // Closing flushes the writer and also closes the underlying stream.
        if (sWriter != null) sWriter.Close();
      }
    }
    #endregion

  }

}
