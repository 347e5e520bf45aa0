using System.Collections.Generic;

namespace com.teldevel.cps.Runtime
{
    // The requests RuntimeBridge sends and the results it reads. Each travels as the record table
    // of its base: ValueHolder as RecordView, FlagHolder as FlagView, IntValue as Int32Table,
    // IntObject as IntTable; SessionRequest, SessionResult and InfoRequest have tables of their own.
    internal class ErrorReport : IntValue
    {
        public void SetCode(int code)
        {
            Value(code);
        }
    }
    internal class ErrorReportResult
    {
    }
    internal class VersionRequest
    {
    }
    internal class VersionResult : IntObject
    {
        public int Code()
        {
            return Value();
        }
    }
    internal class HandleRequest : ValueHolder
    {
        public void SetHandle(uint handle)
        {
            SetValue(handle);
        }
    }
    internal class HandleResult : FlagHolder
    {
        public bool Succeeded()
        {
            return IsSet();
        }
    }
    internal class AddressRequest : ValueHolder
    {
        public void SetId(uint id)
        {
            SetValue(id);
        }
    }
    internal class AddressResult : ValueHolder
    {
        public uint Handle()
        {
            return GetValue();
        }
    }
    internal class StatusRequest : ValueHolder
    {
        public void SetId(uint id)
        {
            SetValue(id);
        }
    }
    internal class StatusResult : FlagHolder
    {
        public bool Result()
        {
            return IsSet();
        }
    }
    internal class SlotStatusRequest : ValueHolder
    {
        public void SetSlot(uint slot)
        {
            SetValue(slot);
        }
    }
    internal class SlotStatusResult : FlagHolder
    {
        public bool IsEnabled()
        {
            return IsSet();
        }
    }
    internal class InfoRequest
    {
        private ulong apiInfo;
        public ulong ApiInfo()
        {
            return apiInfo;
        }
        public void SetApiInfo(ulong value)
        {
            apiInfo = value;
        }
    }
    internal class InfoResult : FlagHolder
    {
        public bool Succeeded()
        {
            return IsSet();
        }
    }
    internal class ReleaseRequest
    {
    }
    internal class ReleaseResult : FlagHolder
    {
        public bool Succeeded()
        {
            return IsSet();
        }
    }
    internal class SessionRequest
    {
        private uint source;
        private uint target;
        private List<byte> data;
        private uint outputSize;
        public SessionRequest()
        {
            SetData(new List<byte>());
        }
        public uint Source()
        {
            return source;
        }
        public void SetSource(uint value)
        {
            source = value;
        }
        public uint Target()
        {
            return target;
        }
        public void SetTarget(uint value)
        {
            target = value;
        }
        public List<byte> Data()
        {
            return data;
        }
        public void SetData(List<byte> value)
        {
            data = value;
        }
        public uint OutputSize()
        {
            return outputSize;
        }
        public void SetOutputSize(uint value)
        {
            outputSize = value;
        }
    }
    internal class SessionResult
    {
        private uint status;
        private List<byte> input;
        private List<byte> output;
        public SessionResult()
        {
            SetStatus(0u);
            SetInput(new List<byte>());
            SetOutput(new List<byte>());
        }
        public uint Status()
        {
            return status;
        }
        public void SetStatus(uint value)
        {
            status = value;
        }
        public List<byte> Input()
        {
            return input;
        }
        public void SetInput(List<byte> value)
        {
            input = value;
        }
        public List<byte> Output()
        {
            return output;
        }
        public void SetOutput(List<byte> value)
        {
            output = value;
        }
    }
}
