/*
 * Handles admin AJAX actions for ads and friendly links: Dispatch checks permission, reads the
 * action name from Template.Arr[0] and calls one handler method. Each handler reads POST fields or
 * further Template.Arr entries and builds SQL text with "{pre}" table and column prefixes. Every
 * handler runs that SQL through conn.db and then calls Fun.alertMsg with Fun.getRefer(). Text
 * values pass through SqlText and id values through SqlIds before concatenation; sort values go in
 * unquoted once Fun.isNum accepts them. Most link handlers also write an admin log entry via
 * admin.InsertLog.
 */
using System;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace admin_ajax_ads
{
    public class AdLinkAjaxHandler
    {
        /// <summary>
        /// The four collaborators are typed dynamic, so every member call on them is bound at run
        /// time and returns object, which is why results are wrapped in Conversions and Operators
        /// calls.
        /// </summary>
        private dynamic Template;

        private dynamic Fun;

        private dynamic conn;

        private dynamic admin;

        /// <summary>
        /// Each handler instance creates its own template, helper, database and admin objects
        /// rather than sharing them.
        /// </summary>
        public AdLinkAjaxHandler()
        {
            this.Template = new MainClass.MainClass_Template();
            this.Fun = new MainClass.MainClass_Fun();
            this.conn = new MainClass.MainClass_DB();
            this.admin = new admin_fun.admin_Global();
        }

        /// <summary>
        /// The permission check runs before any action is read. Matching uses binary comparison, so
        /// "linkdel" does not match "LinkDel". An unknown or empty action falls through every
        /// branch and nothing is executed. delFile is not reachable from here.
        /// </summary>
        public void Dispatch()
        {
            new MainClass_Global.MainClass_Global().checkPower();
            string action = Conversions.ToString(this.Template.Arr[0]);
            if (Operators.CompareString(action, "AdsAddSave", false) == 0)
            {
                this.AdsAddSave();
            }
            else if (Operators.CompareString(action, "LinkAdd", false) == 0)
            {
                this.LinkAdd();
            }
            else if (Operators.CompareString(action, "LinkDel", false) == 0)
            {
                this.LinkDel();
            }
            else if (Operators.CompareString(action, "LinkDelAll", false) == 0)
            {
                this.LinkDelAll();
            }
            else if (Operators.CompareString(action, "LinkEditAll", false) == 0)
            {
                this.LinkEditAll();
            }
            else if (Operators.CompareString(action, "LinkHide", false) == 0)
            {
                this.LinkHide();
            }
            else if (Operators.CompareString(action, "LinkEditSave", false) == 0)
            {
                this.LinkEditSave();
            }
            else if (Operators.CompareString(action, "LinkMoveToNext", false) == 0)
            {
                this.LinkMoveToNext();
            }
            else if (Operators.CompareString(action, "LinkMoveToLast", false) == 0)
            {
                this.LinkMoveToLast();
            }
        }

        /// <summary>
        /// Saves a new ad row and also writes its content to a .js file under the default
        /// template's ads folder, named after enName.
        /// </summary>
        public void AdsAddSave()
        {
            string name = Conversions.ToString(this.Fun.getForm("pre_name", "post"));
            string enName = Conversions.ToString(this.Fun.getForm("pre_enname", "post"));
            string description = Conversions.ToString(this.Fun.getForm("pre_des", "post"));
            string content = Conversions.ToString(this.Fun.getForm("pre_content", "post"));
            // The database gets the HTML-encoded content, while the file written below gets the
            // raw content.
            string encodedContent = Conversions.ToString(this.Fun.encodeHtml(content));
            if (Conversions.ToBoolean(Operators.OrObject(this.Fun.isNul(name), this.Fun.isNul(enName))))
            {
                this.Fun.die("出错了！");
            }
            // enName becomes part of a file path, so any character from
            // Path.GetInvalidFileNameChars, including '/', makes the save stop through Fun.die.
            if (enName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                this.Fun.die("出错了！");
            }
            string sql = "insert into {pre}ads({pre}name,{pre}enname,{pre}des,{pre}content) values ('" + SqlText(name) + "','" + SqlText(enName) + "','" + SqlText(description) + "','" + SqlText(encodedContent) + "')";
            this.conn.db(sql, "execute");
            // Example: defaultTemplate "blue" and enName "top" give
            // "../../template/blue/ads/top.js".
            this.Template.createTextFile(content, Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("../../template/", this.Template.defaultTemplate), "/ads/"), enName), ".js"), "");
            this.Fun.alertMsg("添加成功！", this.Fun.getRefer());
        }

        /// <summary>
        /// Adds a friendly link; name and url are required, while type, description and picture may
        /// be empty.
        /// </summary>
        public void LinkAdd()
        {
            string name = Conversions.ToString(this.Fun.getForm("pre_name", "post"));
            string url = Conversions.ToString(this.Fun.getForm("pre_url", "post"));
            string type = Conversions.ToString(this.Fun.getForm("pre_type", "post"));
            string description = Conversions.ToString(this.Fun.getForm("pre_des", "post"));
            string picture = Conversions.ToString(this.Fun.getForm("pre_pic", "post"));
            if (Conversions.ToBoolean(Operators.OrObject(this.Fun.isNul(name), this.Fun.isNul(url))))
            {
                this.Fun.die("网站名称或网站地址不能为空！");
            }
            string sort = Conversions.ToString(this.Fun.getForm("pre_sort", "post"));
            if (Conversions.ToBoolean(this.Fun.isNul(sort)))
            {
                // An empty sort puts the link after the current maximum, e.g. max sort 12 gives
                // 13.
                sort = Conversions.ToString(Operators.AddObject(this.conn.db("select max({pre}sort) from {pre}link", "count"), 1));
            }
            // A non-numeric sort is replaced with 1 instead of being rejected; the check matters
            // because sort is concatenated into the SQL without quotes.
            if (Conversions.ToBoolean(Operators.NotObject(this.Fun.isNum(sort))))
            {
                sort = "1";
            }
            string sql = "insert into {pre}link({pre}type,{pre}name,{pre}pic,{pre}url,{pre}des,{pre}sort)values ('" + SqlText(type) + "','" + SqlText(name) + "','" + SqlText(picture) + "','" + SqlText(url) + "','" + SqlText(description) + "'," + sort + ")";
            this.conn.db(sql, "execute");
            this.admin.InsertLog("1", "广告→添加友情链接→添加友情链接");
            this.Fun.alertMsg("添加成功", this.Fun.getRefer());
        }

        /// <summary>
        /// Updates one link, identified by Template.Arr[1], from the same form fields LinkAdd uses.
        /// Unlike LinkAdd, a non-numeric sort is rejected through Fun.die.
        /// </summary>
        public void LinkEditSave()
        {
            string missingMessage = "网站名称或网站地址不能为空！";
            string sortMessage = "排序必须为数字！";
            string name = Conversions.ToString(this.Fun.getForm("pre_name", "post"));
            string url = Conversions.ToString(this.Fun.getForm("pre_url", "post"));
            string type = Conversions.ToString(this.Fun.getForm("pre_type", "post"));
            string description = Conversions.ToString(this.Fun.getForm("pre_des", "post"));
            string picture = Conversions.ToString(this.Fun.getForm("pre_pic", "post"));
            if (Conversions.ToBoolean(Operators.OrObject(this.Fun.isNul(name), this.Fun.isNul(url))))
            {
                this.Fun.die(missingMessage);
            }
            string sort = Conversions.ToString(this.Fun.getForm("pre_sort", "post"));
            if (Conversions.ToBoolean(this.Fun.isNul(sort)))
            {
                sort = Conversions.ToString(Operators.AddObject(this.conn.db("select max({pre}sort) from {pre}link", "count"), 1));
            }
            if (Conversions.ToBoolean(Operators.NotObject(this.Fun.isNum(sort))))
            {
                this.Fun.die(sortMessage);
            }
            string sql = "update {pre}link set {pre}type='" + SqlText(type) + "',{pre}name='" + SqlText(name) + "',{pre}pic='" + SqlText(picture) + "',{pre}url='" + SqlText(url) + "',{pre}des='" + SqlText(description) + "',{pre}sort=" + sort + " where {pre}id=";
            // The id from Arr[1] goes through SqlIds, so a missing or non-numeric id makes the
            // statement target id 0.
            this.conn.db(sql + SqlIds((object)this.Template.Arr[1]), "execute");
            this.admin.InsertLog("1", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("广告→友情链接管理→编辑→编友情链接(链接ID为:", this.Template.Arr[1]), ")")));
            this.Fun.alertMsg("修改成功", this.Fun.getRefer());
        }

        /// <summary>
        /// Deletes the single link whose id is in Template.Arr[1] and logs that id.
        /// </summary>
        public void LinkDel()
        {
            this.conn.db("delete from {pre}link where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute");
            this.admin.InsertLog("1", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("广告→友情链接管理→删除(链接ID为:", this.Template.Arr[1]), ")")));
            this.Fun.alertMsg("", this.Fun.getRefer());
        }

        /// <summary>
        /// Toggles a link's hidden state by editing its type string, taking the current type from
        /// Template.Arr[2] and the id from Arr[1]. Examples: "" becomes "fonthide", "font" becomes
        /// "fonthide", "fonthide" becomes "font". Every occurrence of "hide" is removed when one is
        /// present.
        /// </summary>
        public void LinkHide()
        {
            string type = Conversions.ToString(this.Template.Arr[2]);
            if (Operators.CompareString(type, "", false) == 0)
            {
                type = "fonthide";
            }
            else if (Strings.InStr(type, "hide", CompareMethod.Binary) > 0)
            {
                type = Strings.Replace(type, "hide", "", 1, -1, CompareMethod.Binary);
            }
            else
            {
                type += "hide";
            }
            this.conn.db("UPDATE {pre}link SET {pre}type='" + SqlText(type) + "' where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute");
            this.admin.InsertLog("1", Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("广告→友情链接管理→解除隐藏/隐藏链接(链接ID为:", this.Template.Arr[1]), ")")));
            // Removes the cached admin link-list page after the type changes.
            this.Fun.delFile(this.Template.getCacheFile("admin/广告_友情链接管理.html"));
            this.Fun.alertMsg("", this.Fun.getRefer());
        }

        /// <summary>
        /// Always returns false without using fileDir.
        /// </summary>
        public bool delFile(string fileDir)
        {
            return false;
        }

        /// <summary>
        /// Raises a link's sort to the next larger sort value that exists. Example: this link has 5
        /// and others have 3, 7 and 9; two rows are later, so this link gets 7. Only this row
        /// changes, so the row that held 7 keeps it. With no later rows, sort simply becomes 6.
        /// </summary>
        public void LinkMoveToNext()
        {
            string currentSort = Conversions.ToString(this.conn.db("select {pre}sort from {pre}link where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute")[0]);
            // currentSort is concatenated unquoted into the comparison, so it is used exactly as
            // the first query returned it.
            string laterCount = Conversions.ToString(this.conn.db("select count(*) from {pre}link  where {pre}sort>" + currentSort, "execute")[0]);
            if (Conversions.ToDouble(laterCount) > 0.0)
            {
                string nextSort = Conversions.ToString(this.conn.db("select top 1 {pre}sort from {pre}link  where {pre}sort>" + currentSort + " order by {pre}sort asc", "execute")[0]);
                this.conn.db("update {pre}link set {pre}sort=" + nextSort + " where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute");
            }
            else
            {
                this.conn.db("update {pre}link set {pre}sort={pre}sort+1 where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute");
            }
            this.Fun.alertMsg("", this.Fun.getRefer());
        }

        /// <summary>
        /// Mirror of LinkMoveToNext toward smaller values. Example: sorts 3, 5 (this link) and 7
        /// give this link 3; when no smaller sort exists, 5 becomes 4. No log entry is written for
        /// either move.
        /// </summary>
        public void LinkMoveToLast()
        {
            string currentSort = Conversions.ToString(this.conn.db("select {pre}sort from {pre}link where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute")[0]);
            string earlierCount = Conversions.ToString(this.conn.db("select count(*) from {pre}link  where {pre}sort<" + currentSort, "execute")[0]);
            if (Conversions.ToDouble(earlierCount) > 0.0)
            {
                string previousSort = Conversions.ToString(this.conn.db("select top 1 {pre}sort from {pre}link  where {pre}sort<" + currentSort + " order by {pre}sort desc", "execute")[0]);
                this.conn.db("update {pre}link set {pre}sort=" + previousSort + " where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute");
            }
            else
            {
                this.conn.db("update {pre}link set {pre}sort={pre}sort-1 where {pre}id=" + SqlIds((object)this.Template.Arr[1]), "execute");
            }
            this.Fun.alertMsg("", this.Fun.getRefer());
        }

        /// <summary>
        /// Deletes every link whose id appears in the comma-separated pre_id field. Spaces are
        /// stripped first, so "3, 5" becomes "3,5"; if any part is not an integer, SqlIds returns
        /// "0" and the IN list holds only 0.
        /// </summary>
        public void LinkDelAll()
        {
            string ids = Conversions.ToString(this.Fun.replaceStr(this.Fun.getForm("pre_id", "post"), " ", ""));
            this.conn.db("delete from {pre}link where {pre}id in (" + SqlIds(ids) + ")", "execute");
            this.admin.InsertLog("1", "广告→友情链接管理→批量删除(链接ID为:" + ids + ")");
            this.Fun.alertMsg("", this.Fun.getRefer());
        }

        /// <summary>
        /// Updates name, url and sort for each id in pre_id, reading per-row fields whose names end
        /// in the id, e.g. id 7 reads pre_name7, pre_url7 and pre_sort7. Type, picture and
        /// description are not touched. Rows are processed in order, so when a later row fails
        /// validation, earlier rows have already been updated.
        /// </summary>
        public void LinkEditAll()
        {
            string missingMessage = "网站名称或网站地址不能为空！";
            string sortMessage = "排序必须为数字！";
            // Spaces are removed because each id becomes part of a form field name; an empty
            // pre_id still gives one pass with id "" and fields like "pre_name".
            string ids = Conversions.ToString(this.Fun.replaceStr(this.Fun.getForm("pre_id", "post"), " ", ""));
            string[] idList = ids.Split(',');
            for (int i = 0; i < idList.Length; i++)
            {
                string id = idList[i];
                string name = Conversions.ToString(this.Fun.getForm("pre_name" + id, "post"));
                if (Conversions.ToBoolean(this.Fun.isNul(name)))
                {
                    this.Fun.die(missingMessage);
                }
                string sort = Conversions.ToString(this.Fun.getForm("pre_sort" + id, "post"));
                if (Conversions.ToBoolean(this.Fun.isNul(sort)))
                {
                    // An empty sort is recomputed per row as max+1, and each query sees the
                    // updates made earlier in the loop.
                    sort = Conversions.ToString(Operators.AddObject(this.conn.db("select max({pre}sort) from {pre}link", "count"), 1));
                }
                string url = Conversions.ToString(this.Fun.getForm("pre_url" + id, "post"));
                if (Conversions.ToBoolean(this.Fun.isNul(url)))
                {
                    this.Fun.die(missingMessage);
                }
                if (Conversions.ToBoolean(Operators.NotObject(this.Fun.isNum(sort))))
                {
                    this.Fun.die(sortMessage);
                }
                string sql = "update {pre}link set {pre}name='" + SqlText(name) + "',{pre}url='" + SqlText(url) + "',{pre}sort=" + sort + " where {pre}id=" + SqlIds(id);
                this.conn.db(sql, "execute");
            }
            this.admin.InsertLog("1", "广告→友情链接管理→批量修改选中友情链接(链接ID为：" + ids + ")");
            this.Fun.alertMsg("", this.Fun.getRefer());
        }

        /// <summary>
        /// Doubles single quotes so a value fits inside a quoted SQL string, e.g. O'Neil becomes
        /// O''Neil; null becomes an empty string.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Returns the input unchanged only if every comma-separated part parses as a long,
        /// otherwise "0". Examples: "3,5" gives "3,5"; "3,x", "3,,5", a trailing comma or an empty
        /// string give "0". Negative numbers like "-1" pass.
        /// </summary>
        private static string SqlIds(object value)
        {
            string ids = Conversions.ToString(value);
            if (string.IsNullOrEmpty(ids))
            {
                return "0";
            }
            foreach (string part in ids.Split(','))
            {
                long number;
                if (!long.TryParse(part, out number))
                {
                    return "0";
                }
            }
            return ids;
        }
    }
}
