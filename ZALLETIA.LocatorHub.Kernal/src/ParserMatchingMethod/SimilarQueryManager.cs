/*
 * Caches result tables under a key made of a prefix plus a path string, so a later stack element
 * that shares part of that path can reuse a stored table. Each step of the path adds '@@' + the
 * owner parser identity + '=' + the match string + ':', starting at the element itself and walking
 * up through Parent.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Tries to manage a table of similar queries, so that partial result sets generated whilst parsing can
    /// be re-used on the next generated query, to save having to re-run query database calls.
    /// </summary>
    public class SimilarQueryManager
    {

        Dictionary<string, DataTable> _CloseQueries = new Dictionary<string, DataTable>();
        public void AddSimilarQuery(StackElement e, DataTable Result, string KeyPrefix)
        {
            string Id = "";
            StackElement s = e;
            for (; s != null; s = s.Parent)
            {
                // The key covers the whole chain from e to the root and skips elements with an
                // empty match string. For example, child 'A' of parser X under parent 'B' of
                // parser Y gives '@@X=A:@@Y=B:'. The first table stored under a key is kept and
                // later ones are ignored.
                if (!String.IsNullOrEmpty(s.CurrentMatchString)) Id += "@@" + s.OwnerParser.ParserIdentity + "=" + s.CurrentMatchString + ":";
            }
            if (!_CloseQueries.ContainsKey(KeyPrefix + Id))
            {
                _CloseQueries.Add(KeyPrefix + Id, Result);
            }
        }


        public DataTable FindCloseQuery(StackElement e, string KeyPrefix)
        {
            string Id = KeyPrefix;
            StackElement s = e;
            DataTable Result = null;
            for (; s != null; s = s.Parent)
            {
                // Before extending the key with an ancestor, if that ancestor's parser can give a
                // full result table and e has match text, the search restarts from that ancestor
                // with its own path. A hit there is returned first.
                if ((s != e) && (s.OwnerParser.CanGetFullResultTable) && (!string.IsNullOrEmpty(e.CurrentMatchString)))
                {
                    DataTable Found = this.FindCloseQuery(s, KeyPrefix);
                    if (Found != null) return Found;
                }
                if (!String.IsNullOrEmpty(s.CurrentMatchString)) Id += "@@" + s.OwnerParser.ParserIdentity + "=" + s.CurrentMatchString + ":";
                // The key grows one ancestor at a time, so the first hit is the stored path
                // closest to e.
                if (_CloseQueries.ContainsKey(Id))
                {
                    Result = _CloseQueries[Id];
                    break;
                }
            }
            if (Result != null) return Result;
            return null;
        }

        public DataTable FindCloseQueryNoStack(StackElement e, string KeyPrefix)
        {
            string Id = KeyPrefix;
            StackElement s = e;
            DataTable Result = null;
            for (; s != null; s = s.Parent)
            {
                // Unlike FindCloseQuery, every element is added even when its match string is
                // empty, which produces '@@id=:', and there is no restart from ancestors.
                Id += "@@" + s.OwnerParser.ParserIdentity + "=" + s.CurrentMatchString + ":";
                if (_CloseQueries.ContainsKey(Id))
                {
                    Result = _CloseQueries[Id];
                    break;
                }
            }
            if (Result != null) return Result;
            return null;
        }
    }
}
