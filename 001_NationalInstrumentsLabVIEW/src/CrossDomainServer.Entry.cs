/*
 * Entry points that Initialize registers: assembly resolve paths, creating instances, and
 * converting a .NET object back to LabVIEW data.
 */
using System;

namespace NationalInstruments.LabVIEW
{
    public unsafe partial class CrossDomainServer
    {
        /// <summary>
        /// Every catch below goes through here. With errStrOut null, only the code is returned. A
        /// TargetInvocationException is unwrapped first, so a missing file reports 7 instead of
        /// 1172.
        /// </summary>
        private static int ErrorCode(Exception e, LStr*** errStrOut)
        {
            DNError err = DNError.DNErrorFromException(e);
            return (err != null) ? DNError.ExtractErrorMsg(err, errStrOut) : DNError.kDNUnknownErr;
        }

        // Registers each assembly's name and path with the resolver.
        private unsafe int DNSetAssemblyResolvePaths(LVAssembly** lvAssemblyArray, uint size)
        {
            // Paths registered before a failure stay registered, and the method returns at the
            // first exception.
            try
            {
                for (uint i = 0; i < size; i++)
                {
                    // size must not exceed the array's length, for example the setup's
                    // resolveAssemblyCount.
                    CompInfoAssemblyResolver.RegisterAssemblyPath(new string(lvAssemblyArray[i]->pAssemblyName), new string(lvAssemblyArray[i]->pAssemblyPath));
                }
            }
            catch (Exception e)
            {
                return ErrorCode(e, null);
            }
            return DNError.kNoError;
        }

        // The arguments are the objects behind the ObjectIds in paramDataArray.
        private unsafe int DNCreateInstanceInDomain(int isDesigntime, LVAssembly* lvAssembly, char* typeName, int numParams, int* paramFlagArray, int* paramDataArray, int* pInstance, int licenseContext, LStr*** errStrOut)
        {
            try
            {
                // The type is looked up from the LVAssembly and the name. The arguments are
                // already .NET objects, so no LabVIEW conversion happens here.
                Type type = GetType(lvAssembly, new string(typeName));
                object[] args = new object[numParams];
                for (int i = 0; i < numParams; i++)
                {
                    // If construction throws, pInstance is left as it was, because it is only
                    // written after CreateInstance returns.
                    args[i] = new ObjectId(paramDataArray[i]).Target;
                }
                *pInstance = new ObjectId(m_runtime.CreateInstance(type, args, licenseContext, isDesigntime != 0)).ToNative();
            }
            catch (Exception e)
            {
                return ErrorCode(e, errStrOut);
            }
            return DNError.kNoError;
        }

        // The class comes from wcharArr[0..2] and each argument's type from the triples that
        // follow; the arguments are LabVIEW data, and ref and out ones are written back.
        private unsafe int DNCreateInstanceInDomainNew(int isDesigntime, int numParams, int* paramFlagArray, int* classInstance, int licenseContext, byte** LVData, char** wcharArr, IlvTypeDescriptor** tdrArr, LStr*** errStrOut)
        {
            try
            {
                // wcharArr holds triples of type name, assembly name and path. With numParams 2,
                // the class is at 0..2, argument 0 at 3..5 and argument 1 at 6..8, so the array
                // needs 3*(numParams+1) entries.
                Type type = GetType(new string(wcharArr[0]), new string(wcharArr[1]), new string(wcharArr[2]));
                object[] args = new object[numParams];
                for (int i = 0; i < numParams; i++)
                {
                    char** pWChars = &wcharArr[3 + i * 3];
                    Type paramType = GetType(new string(pWChars[0]), new string(pWChars[1]), new string(pWChars[2]));
                    // Each LabVIEW value is converted by its descriptor to the parameter's .NET
                    // type before the constructor runs, and args keeps the converted objects for
                    // the write-back.
                    DNConvertToDNType(LVData[i], tdrArr[i], paramType, out args[i]);
                }
                *classInstance = new ObjectId(m_runtime.CreateInstance(type, args, licenseContext, isDesigntime != 0)).ToNative();
                // The write-back runs after construction so that changes a constructor makes to
                // ref and out arguments reach LabVIEW. It covers only flags with kAfter set, which
                // includes 3 (in and out).
                for (int i = 0; i < numParams; i++)
                {
                    if ((paramFlagArray[i] & DNObjUtils.kAfter) != 0)
                    {
                        DNConvertToLVType(args[i], LVData[i], tdrArr[i]);
                    }
                }
            }
            catch (Exception e)
            {
                // If a write-back throws, classInstance has already been written, yet an error
                // code is still returned.
                return ErrorCode(e, errStrOut);
            }
            return DNError.kNoError;
        }

        private unsafe int DNConvertToLVType(int* pDNDataObject, void* pLvData, IlvTypeDescriptor* td, int bFreeData, LStr*** errStrOut)
        {
            try
            {
                // The ObjectId is rebuilt from the native int at pDNDataObject. bFreeData becomes
                // true for any non-zero value.
                ObjectId id = new ObjectId(*pDNDataObject);
                m_runtime.ConvertToLVType(&id, (IntPtr)pLvData, (IntPtr)td, bFreeData != 0);
            }
            catch (Exception e)
            {
                return ErrorCode(e, errStrOut);
            }
            return DNError.kNoError;
        }
    }
}
