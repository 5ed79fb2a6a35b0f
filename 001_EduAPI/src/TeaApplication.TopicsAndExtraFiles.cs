/*
 * Teacher-side editing of the project archive: topic databases are stored as numbered .toptip
 * entries listed in the header, and outside files are copied into the archive's extra-file folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using EduAPI.Core;
using EduAPI.DB;
using EduAPI.Library;
using EduAPI.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EduAPI
{
    /// <summary>
    /// 教师 API 类
    /// </summary>
    public partial class TeaApplication : EduApplication
    {
        /// <summary>
        /// 添加一个主题数据库
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool AddTopicDb(DbToptip db)
        {
            // If topics exist and the project allows only one, the first topic's entry is
            // overwritten under its existing id and the header list is left unchanged. Otherwise a
            // new id is taken: id 3, for example, is stored as 3.toptip and recorded with the
            // topic name. The archive is not saved here.
            if (HeaderInfo.ToptipPropertyGroup.Count() != 0)
                if (ProjectDb.OnlyOneTopic)
                {
                    var property = HeaderInfo.ToptipPropertyGroup.Item(0);
                    var fileName = property.Id + ".toptip";
                    Zip.Remove(fileName);
                    db.XmlDb.TopicId = property.Id;
                    Zip.AddStream(fileName, db.GetStream());
                    return true;
                }

            var newId = HeaderInfo.ToptipPropertyGroup.GetNextId();
            var newFileName = newId + ".toptip";
            db.XmlDb.TopicId = newId;
            Zip.AddStream(newFileName, db.GetStream());
            HeaderInfo.ToptipPropertyGroup.Add(newId, db.TopicName);
            return true;
        }

        /// <summary>
        /// 添加一个文件 到 /Infos/Extra/
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool AddExtraFile(string path)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            if (!System.IO.File.Exists(path))
                return false;
            // Only the file name is kept, so files with the same name from different folders map
            // to the same entry.
            Zip.AddFile(@"Infos\Extra\" + Path.GetFileName(path), path);
            Zip.Save();
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Stream GetExtraFile(string pathName)
        {
            return Zip.GetSteam(@"Infos\Extra\" + pathName);
        }
    }
}
