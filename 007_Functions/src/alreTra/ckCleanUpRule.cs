/*
 * A rule whose Evaluate ignores its inputs and returns true, leaving text and error message
 * unchanged.
 */
using DraviVo;


namespace alreTra
{
    public class ckCleanUpRule
    {


        public string Signature = "BaseRule (ParamValues)";
       
        public bool Evaluate(string[] parameters, ref string textStream, DraviVo.ThDocumentPage ckPage,
            ref string errMsg)
        {
            
            return true;

        }


    }//class ckClean


}
