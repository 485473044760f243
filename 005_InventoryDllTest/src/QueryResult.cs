/*
 * Data holders for query results. SingleQueryResult pairs a returned string with a list of PC
 * names. QueryResult keeps a list of such entries together with the query's settings and input.
 * Neither class has logic beyond its construction defaults.
 */
using System.Collections.Generic;

namespace InventoryDllTest
{
    /// <summary>
    /// Query response for single PC
    /// </summary>
    public class SingleQueryResult
    {
        private List<string> _listPCNames;
        private string _strReturnedString;

        #region Member Accessors

        public List<string> PCNames
        {
            get { return _listPCNames; }
            set { _listPCNames = value; }
        }

        public string ReturnedString
        {
            get { return _strReturnedString; }
            set { _strReturnedString = value; }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The name list starts empty rather than null, so callers can add to PCNames at once. The
        /// setter can still replace it with null.
        /// </summary>
        public SingleQueryResult()
        {
            _listPCNames = new List<string>();
        }
        #endregion
    }

    /// <summary>
    /// General query response
    /// </summary>
    public class QueryResult
    {
        private List<SingleQueryResult> _listSingleQueryResult;
        private string _strInfo;
        private string _strInfoMember;
        private EQueryType _Type;
        private string _strInputString;

        #region Member Accessors

        public List<SingleQueryResult> SingleResults
        {
            get { return _listSingleQueryResult; }
            set { _listSingleQueryResult = value; }
        }
        public string Info
        {
            get { return _strInfo; }
            set { _strInfo = value; }
        }
        public string MemberToSearch
        {
            get { return _strInfoMember; }
            set { _strInfoMember = value; }
        }
        public string InputString
        {
            get { return _strInputString; }
            set { _strInputString = value; }
        }
        public EQueryType QueryType
        {
            get { return _Type; }
            set { _Type = value; }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// SingleResults starts empty and QueryType starts as QueryType_NONE. Info, MemberToSearch
        /// and InputString stay null until they are set.
        /// </summary>
        public QueryResult()
        {
            _listSingleQueryResult = new List<SingleQueryResult>();
            _Type = EQueryType.QueryType_NONE;
        }
        #endregion

    }
}
