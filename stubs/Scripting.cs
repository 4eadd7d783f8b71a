// Stand-ins for the Windows scripting objects that the programs create by ProgId
// (Scripting.FileSystemObject, Scripting.Dictionary, WScript.Shell): only the members they call.
namespace Scripting
{
    using System.Collections.Specialized;
    using System.IO;
    using System.Text;

    public class FileSystemObject
    {
        public bool FileExists(string FileSpec)
        {
            return System.IO.File.Exists(FileSpec);
        }

        public void DeleteFile(string FileSpec)
        {
            System.IO.File.Delete(FileSpec);
        }

        public File GetFile(string FilePath)
        {
            if (!FileExists(FilePath)) throw new FileNotFoundException("File not found", FilePath);
            return new File(FilePath);
        }

        /// <summary>Opens the file for reading (IOMode 1), creating it if asked to.</summary>
        public TextStream OpenTextFile(string FileName, int IOMode = 1, bool Create = false)
        {
            return new TextStream(new StreamReader(new FileStream(FileName, Create ? FileMode.OpenOrCreate : FileMode.Open,
                FileAccess.Read, FileShare.ReadWrite), Encoding.Default));
        }
    }

    public class File
    {
        readonly string path;

        public File(string path)
        {
            this.path = path;
        }

        /// <summary>The size now, read anew at each call.</summary>
        public long Size
        {
            get { return new FileInfo(path).Length; }
        }
    }

    public class TextStream
    {
        readonly StreamReader reader;

        public TextStream(StreamReader reader)
        {
            this.reader = reader;
        }

        public bool AtEndOfStream
        {
            get { return reader.Peek() < 0; }
        }

        public string ReadLine()
        {
            return reader.ReadLine();
        }

        public void Close()
        {
            reader.Dispose();
        }
    }

    public class Dictionary
    {
        readonly OrderedDictionary items = new OrderedDictionary();

        public void Add(object Key, object Item)
        {
            items.Add(Key, Item);
        }

        /// <summary>The items in the order they were added.</summary>
        public object[] Items()
        {
            var result = new object[items.Count];
            items.Values.CopyTo(result, 0);
            return result;
        }
    }
}

namespace WScript
{
    /// <summary>Created by CSVToSQLite; none of its members is called.</summary>
    public class Shell
    {
    }
}
