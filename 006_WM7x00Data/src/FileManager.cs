/*
 * Writes any serializable object graph to a file with BinaryFormatter and reads it back. The
 * loader returns a plain object, so the caller must cast it to the saved type.
 */
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace WM7x00Data
{
    public static class FileManager
    {
        /// <summary>
        /// バイナリから読み込む
        /// </summary>
        public static object LoadFromBinaryFile(string path)
        {
            // FileMode.Open requires the file to exist.
            using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read))
            {
                BinaryFormatter bf = new BinaryFormatter();
                object obj = bf.Deserialize(fs);
                fs.Close();
                return obj;
            }
        }

        /// <summary>
        /// バイナリファイルへ保存する
        /// </summary>
        public static void SaveToBinaryFile(string path, object obj)
        {
            // FileMode.Create replaces any existing file's contents.
            using (FileStream fs = new FileStream(path, FileMode.Create, FileAccess.Write))
            {
                BinaryFormatter bf = new BinaryFormatter();
                bf.Serialize(fs, obj);
                fs.Close();
            }
        }
    }
}
