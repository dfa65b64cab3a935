/*
 * Checks a query once, at construction, for WHERE criteria it cannot support, and records any it
 * finds under the Where rank. A condition tree is supported only when every condition node in it
 * uses the And operator. When it fails, an empty list is stored under OperationRank.Where, so the
 * presence of that key is the signal.
 */
using EvdeFen.Sql;


namespace Licensing {
    internal sealed class QueryEvaluationResult : IQueryEvaluationResult{

        /// <summary>
        /// Nothing in this class assigns this field, so GetResultInfo returns Partial.
        /// </summary>
        private ResultInfo fResultInfo = ResultInfo.Partial;
        internal ColumnMap<OperationRank, ItemList<object>> UnsupportedOperations = new ColumnMap<OperationRank, ItemList<object>>();


        public QueryEvaluationResult(SQLQuery pQuery){
            EvaluateQuery(pQuery);
        }

        public ResultInfo GetResultInfo(){ 
            return fResultInfo;
        }

        public SQLQuery GetExecutableQuery(){
            return null;
        }

        public ItemList<object> GetUnsupportedElements(){
            return null;
        }

        public ColumnMap<OperationRank, ItemList<object>> GetUnsupportedOperations() {
            return UnsupportedOperations;
        }

        protected internal void EvaluateQuery(SQLQuery pQuery){
            SqlParser pSqlParser = (pQuery == null) ? null : pQuery.GetQuery();


            // A null query, a null parser, a missing select or missing criteria records nothing.
            if (pQuery != null && pSqlParser != null && pSqlParser.GetSelect() != null && pSqlParser.GetSelect().GetCriteria() != null){
                if (!IsSupportedCondition(pSqlParser.GetSelect().GetCriteria())){
                    ItemList<object> pUnsupportedWhereElements = new ItemList<object>();
                    UnsupportedOperations.Put(OperationRank.Where, pUnsupportedWhereElements);
                }
            }
        }


        /// <summary>
        /// Checks recursively down the left and right sides. Any node that is not a SqlCondition
        /// counts as supported, so the first non-And node found rejects the whole tree. For
        /// example, "a=1 AND (b=2 OR c=3)" fails at the OR.
        /// </summary>
        private bool IsSupportedCondition(SqlConditionNode pCondition){
            if (pCondition is SqlCondition){
                SqlCondition pSqlCondition = (SqlCondition)pCondition;

                if (SqlLogicalOperator.And != pSqlCondition.GetLogicOp()){
                    return false;
                }

                SqlExpression pLeft = pSqlCondition.GetLeft();

                if (pLeft is SqlCondition){
                    if (!IsSupportedCondition((SqlCondition)pLeft)){
                        return false;
                    }
                }

                SqlExpression pRight = pSqlCondition.GetRight();
                if (pRight is SqlCondition){
                    if (!IsSupportedCondition((SqlCondition) pRight)){
                        return false;
                    }
                }
            }

            return true;
        }



    }

}
