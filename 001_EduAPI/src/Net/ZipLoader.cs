/*
 * Keeps an editable view of a zip archive. Entries added or read are held as in-memory streams in
 * a name-keyed dictionary, which overrides the entry of the same name in the underlying archive.
 * Reads look in the dictionary first and otherwise copy the entry out of the archive, caching that
 * copy, so anything read is written back by later saves. Save writes the dictionary into the
 * archive itself, while SaveAs and GetZipSteam build a separate archive from the unchanged archive
 * entries plus every dictionary stream. Dispose must come after Save, because a ZipArchive in
 * Update mode writes its changes when disposed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace EduAPI.Net
{
    using File = System.IO.File;
    public class ZipLoader
    {

        /// <summary>
        /// Pending streams keyed by entry name; a key here wins over the archive entry with the
        /// same full name in every read and save.
        /// </summary>
        private Dictionary<string, Stream> mDic;
        private ZipArchive archive;
        private ZipLoader()
        {
            mDic = new Dictionary<string, Stream>();
        }

        public static ZipLoader CreateNew()
        {
            ZipLoader zip = new ZipLoader();
            // The backing MemoryStream is never exposed, so Save on a loader made here only
            // changes memory; GetZipSteam or SaveAs are the ways to get the content out.
            zip.archive = new ZipArchive(new MemoryStream(), ZipArchiveMode.Update, true);
            return zip;
        }
        public static ZipLoader CreateOpen(string pPath)
        {
            ZipLoader zip = new ZipLoader();
            zip.archive = ZipFile.Open(pPath, ZipArchiveMode.Update);
            return zip;
        }
        public static ZipLoader CreateOpen(Stream stream)
        {
            ZipLoader zip = new ZipLoader();
            // leaveOpen is true, so the caller's stream stays open after Dispose; Update mode
            // needs a stream that can be read, written and sought.
            zip.archive = new ZipArchive(stream, ZipArchiveMode.Update, true);
            return zip;
        }
        public void AddStream(string name, Stream stream)
        {
            // A second add under the same name replaces the earlier stream instead of throwing.
            if (mDic.ContainsKey(name))
            {
                mDic[name] = stream;
            }
            else
            {
                mDic.Add(name, stream);
            }
        }
        public void AddFile(string name, string filePath)
        {
            try
            {
                // The source is read through a copy, so the temp file is created next to it;
                // File.Copy throws if that .temp file already exists.
                string tempPath = filePath + ".temp";
                File.Copy(filePath, tempPath);
                FileStream stream = File.OpenRead(tempPath);
                MemoryStream memoryStream = new MemoryStream();
                stream.CopyTo(memoryStream);
                stream.Close();
                File.Delete(tempPath);
                AddStream(name, memoryStream);
            }
            catch (Exception e)
            {
                MessageBoxEx.Show(e.Message);
            }
        }

        /// <summary>
        /// 文件夹下的所有文件到zip的指定文件夹
        /// </summary>
        public void AddFold(string foldPath, string foldName)
        {
            // Only files directly in the folder are added, not subfolders. The names are joined
            // with a backslash, and each file is read into memory so no file handle stays open.
            if (Directory.Exists(foldPath))
            {
                string[] files = Directory.GetFiles(foldPath);
                foreach (string file in files)
                {
                    MemoryStream fileStream = new MemoryStream(File.ReadAllBytes(file));
                    string filename = Path.GetFileName(file);
                    AddStream(foldName + "\\" + filename, fileStream);
                }
            }
        }

        public void AddSteams(Dictionary<string, Stream> dicStream)
        {
            // Null and empty dictionaries are ignored; keys already pending are replaced one by
            // one through AddStream.
            if (dicStream == null || dicStream.Count == 0) return;
            foreach (var item in dicStream)
            {
                AddStream(item.Key, item.Value);
            }
        }


        public Stream GetSteam(string name)
        {
            if (mDic.ContainsKey(name))
            {
                return mDic[name];
            }
            // Entries read from the archive are cached in mDic, so later reads return the same
            // stream object and saves write it back, including any changes made to it.
            var stream = GetSteamForZip(name);
            if (stream != null)
            {
                mDic.Add(name, stream);
            }
            return stream;
        }

        public Dictionary<string, Stream> GetSteams(string foldName)
        {
            Dictionary<string, Stream> dic = new Dictionary<string, Stream>();
            foreach (var item in mDic)
            {
                // The match is exact on the directory part: "img\\a.png" gives "img" and matches
                // foldName "img", but "img\\sub\\b.png" does not.
                string dName = Path.GetDirectoryName(item.Key);
                if (dName == foldName)
                {
                    dic.Add(item.Key, item.Value);
                }
            }
            foreach (var item in archive.Entries)
            {
                string dName = Path.GetDirectoryName(item.FullName);
                if (dName == foldName)
                {
                    // Pending streams take precedence, so an archive entry is copied only when no
                    // stream with that name was already collected.
                    if (!dic.ContainsKey(item.FullName))
                    {
                        Stream sr = item.Open();
                        sr.Position = 0;
                        MemoryStream memoryStream = new MemoryStream();
                        sr.CopyTo(memoryStream);
                        sr.Close();
                        dic.Add(item.FullName, memoryStream);

                        mDic.Add(item.FullName, memoryStream);
                    }
                }
            }
            return dic;
        }
        public Dictionary<string, Stream> GetSteamsByExtension(string extensionName)
        {
            Dictionary<string, Stream> dic = new Dictionary<string, Stream>();
            foreach (var item in mDic)
            {
                string dName = Path.GetDirectoryName(item.Key);
                // Matching is a substring test on the directory part of the name, not on the file
                // extension: "x.png\\a.txt" gives "x.png" and matches ".png".
                if (dName.Contains(extensionName))
                {
                    dic.Add(item.Key, item.Value);
                }
            }
            foreach (var item in archive.Entries)
            {
                string dName = Path.GetDirectoryName(item.FullName);
                if (dName.Contains(extensionName))
                {
                    if (!dic.ContainsKey(item.FullName))
                    {
                        Stream sr = item.Open();
                        sr.Position = 0;
                        MemoryStream memoryStream = new MemoryStream();
                        sr.CopyTo(memoryStream);
                        sr.Close();

                        dic.Add(item.FullName, memoryStream);
                        mDic.Add(item.FullName, memoryStream);
                    }
                }
            }
            return dic;
        }
        /// <summary>
        /// 移除指定名称的文件
        /// </summary>
        public bool Remove(string name)
        {
            // The name is dropped from pending streams first, so a deleted entry is not rewritten
            // by a later save.
            if (mDic.ContainsKey(name)) mDic.Remove(name);
            foreach (var item in archive.Entries)
            {
                if (item.FullName == name)
                {
                    item.Delete();
                    // True is returned both when an entry was deleted and when no entry had that
                    // name.
                    return true;
                }
            }
            return true;
        }
        /// <summary>
        /// 获取zip版流
        /// </summary>
        public Stream GetZipSteam()
        {
            MemoryStream memoryStream = new MemoryStream();
            // leaveOpen is true, so disposing outArchive at the end of the using block writes the
            // zip directory into memoryStream without closing it.
            using (ZipArchive outArchive = new ZipArchive(memoryStream, ZipArchiveMode.Update, true))
            {
                //遍历以往的zip子项，加到新的zip文件中
                if (archive != null)
                {
                    foreach (var item in archive.Entries)
                    {
                        // Entries with a pending stream are skipped here and written from mDic
                        // below, so each name appears once.
                        if (mDic.ContainsKey(item.FullName))
                        {
                        }
                        else
                        {
                            Stream sr = item.Open();
                            StreamCopyToZipArchive(sr, outArchive, item.FullName);
                            sr.Close();
                        }
                    }
                }

                foreach (var item in mDic)
                {
                    StreamCopyToZipArchive(item.Value, outArchive, item.Key);
                }
            }
            // Rewound so the caller can read the finished zip from its start.
            memoryStream.Position = 0;
            return memoryStream;
        }
        /// <summary>
        /// 保存
        /// </summary>
        public bool Save()
        {
            // Changes reach the file or stream only when Dispose is called afterwards.
            return SaveZip(archive);
        }
        /// <summary>
        /// 另存为本地文件
        /// </summary>
        public bool SaveAs(string ppath)
        {
            if (ppath == null) return false;
            string dir = Path.GetDirectoryName(Path.GetFullPath(ppath));
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }
            // Opens or creates the target file, then deletes any entries it already had so the
            // result holds only this loader's content.
            ZipArchive outArchive = ZipFile.Open(ppath, ZipArchiveMode.Update);
            while (outArchive.Entries.Count > 0) outArchive.Entries[0].Delete();

            //遍历以往的zip子项，加到新的zip文件中
            foreach (var item in archive.Entries)
            {
                if (mDic.ContainsKey(item.FullName))
                {
                }
                else
                {
                    Stream sr = item.Open();
                    StreamCopyToZipArchive(sr, outArchive, item.FullName);
                    sr.Close();
                }
            }
            // Pending streams are added after the archive entries; disposing outArchive is what
            // writes the file to disk.
            bool saved = SaveZip(outArchive);
            outArchive.Dispose();
            return saved;
        }
        public void Dispose()
        {
            archive.Dispose();
        }

        /// <summary>
        /// 指定相对文件名保存进指定路径的文件
        /// </summary>
        public bool ExportFile(string relativeName, string srcPath)
        {
            // GetSteam may load and cache the entry, so exporting also marks it for writing on the
            // next save.
            Stream sr = GetSteam(relativeName);
            if (sr == null) return false;
            // FileMode.Create overwrites an existing file at that path.
            using (FileStream f = new FileStream(srcPath, FileMode.Create))
            {
                sr.Position = 0;
                sr.CopyTo(f);
            }
            return true;
        }

        private Stream GetSteamForZip(string name)
        {
            var item = archive.GetEntry(name);
            if (item == null) return null;
            Stream sr = item.Open();
            // Setting Position on an entry stream needs a seekable stream; in Update mode entry
            // streams are held in memory and allow it.
            sr.Position = 0;
            MemoryStream memoryStream = new MemoryStream();
            sr.CopyTo(memoryStream);
            sr.Close();

            return memoryStream;
        }
        private bool SaveZip(ZipArchive archive)
        {
            //遍历待保存的流
            foreach (KeyValuePair<string, Stream> pair in mDic)
            {
                // Every pending stream is written, whether it was added, replaced or only read.
                StreamCopyToZipArchive(pair.Value, archive, pair.Key);
            }
            return true;
        }

        private bool StreamCopyToZipArchive(Stream stream, ZipArchive archive, string entryName)
        {
            // An existing entry is reused and overwritten rather than a duplicate name being
            // created.
            ZipArchiveEntry zipArchiveEntry = archive.GetEntry(entryName);
            if (zipArchiveEntry == null)
            {
                zipArchiveEntry = archive.CreateEntry(entryName);
            }
            Stream write = zipArchiveEntry.Open();
            // Setting the length first cuts off the tail of an older, longer entry, so no old
            // bytes remain after the new content.
            write.SetLength(stream.Length);
            // The source is rewound because it may have been read or written before; streams in
            // mDic keep their position between calls.
            stream.Position = 0;
            stream.CopyTo(write);
            write.Close();
            return true;
        }
    }
}
