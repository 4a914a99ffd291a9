/*
 * Exception that carries a class label and the text "label -- message", using an empty prefix for
 * a null label.
 */
using System;

namespace RssDataProvider {

internal class ScopedException : Exception {
    private string exceptionClass;
    private string fullMessage;
    public ScopedException(string exClass, string message):base(message) {
        exceptionClass=exClass;
        fullMessage=(exClass==null?"":exClass)+" -- "+message;
    }
}
}
