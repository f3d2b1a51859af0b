/*
 * Returns a new transform implementation for the chosen wizard mode, and hands each one the
 * MainViewModel given at construction so they all work on the same shared view model. Each call
 * builds a fresh object.
 */
using System;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper.Implementations;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.TransformHelper
{
    /// <summary>
    /// Gives the transform implementation of a wizard mode.
    /// </summary>
    internal class TransformerFactory
    {
        private readonly MainViewModel mainViewModel;

        public TransformerFactory(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
        }

        internal ITransformerFactoryItem GetInstance(TransformDataModeTypes transformDataModeType)
        {
            switch (transformDataModeType)
            {
                case TransformDataModeTypes.SqlTable_To_IxtaTo:
                    return new SqlToApp(mainViewModel);
                case TransformDataModeTypes.IxtaTo_To_SqlTable:
                    return new AppToSql(mainViewModel);
                case TransformDataModeTypes.Html_To_IxtaTo:
                    return new HtmlToIxtaTo(mainViewModel);
                default:
                    // Any enum value without a case lands here, including a number cast to the
                    // enum that matches no member; the message is the value's ToString(), which is
                    // just the number when no member matches.
                    throw new NotSupportedException(transformDataModeType.ToString());
            }
        }
    }
}
