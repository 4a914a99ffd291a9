/*
 * Declares two callbacks, OnTransforming and OnTransformed, each taking TransformEventArgs.
 */
using EvdeFen.Sql;
using System.Data.CData.SharePoint;

namespace ODataProvider {
    internal interface IJsonTransformListener {
        void OnTransformed(TransformEventArgs args);
        void OnTransforming(TransformEventArgs args);
    }
}
