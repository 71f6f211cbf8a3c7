/*
 * The error codes that the entry points return to LabVIEW, and the way an exception becomes one:
 * DNErrorFromException makes any exception a DNError, and ExtractErrorMsg writes its text into a
 * LabVIEW string handle and returns its code.
 */
using System;
using System.IO;
using System.Reflection;

namespace NationalInstruments.LabVIEW
{
    public enum LabVIEWErrorCode
    {
        InternalError = 1174,
        PropertyToInvokeNotFound = 1175,
    }

    public sealed partial class DNError
    {
        public const int kNoError = 0;
        public const int kDNBadArgErr = 1;
        public const int kDNFileNotFoundErr = 7;
        public const int kDNUnknownErr = 1172;
        public const int kDNTypeNotFoundErr = 1386;
        public const int kDNInvalidDotNetNamespaceErr = 1387;
        public const int kDNTypeNotAClassErr = 1388;

        // Puts text, such as the number of the argument that failed, before the message.
        public void PrefixMessage(string prefix)
        {
            m_message = prefix + m_message;
        }

        // A DNError passes through, a TargetInvocationException gives way to its cause, and
        // anything else is wrapped with its cause.
        public static DNError DNErrorFromException(Exception e)
        {
            if (e is TargetInvocationException && e.InnerException != null)
            {
                return DNErrorFromException(e.InnerException);
            }
            DNError err = e as DNError;
            if (err != null)
            {
                return err;
            }
            return new DNError((e is FileNotFoundException) ? kDNFileNotFoundErr : kDNUnknownErr, e.Message, e);
        }

        // Writes the error's text into the LabVIEW string handle at errStrOut, creating or
        // resizing it; nothing is written where errStrOut is null. Returns the error's code.
        public static unsafe int ExtractErrorMsg(DNError err, LStr*** errStrOut)
        {
            if (errStrOut != null)
            {
                string text = err.Message;
                if (err.InnerException != null)
                {
                    text = (text.Length > 0 ? text + "\n" : "") + err.InnerException.DetailedMessage;
                }
                LVConvert.ToLStr(text, errStrOut);
            }
            return err.ErrorCode;
        }
    }
}
