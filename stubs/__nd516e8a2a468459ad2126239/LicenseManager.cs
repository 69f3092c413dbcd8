// Stand-in for the licence manager that 007_AzureManagementSuiteCommon/License.cs names: the
// class and members carry the names the code calls, and no more. Like the licence engine
// stand-in (stubs/VssLic), it always refuses: every call answers that the evaluation has expired,
// so License.CheckEval logs the refusal and leaves the licence information at its defaults.
using System;
using System.Collections.Generic;

namespace __nd516e8a2a468459ad2126239
{
    public class LicenseRefusedException : Exception
    {
        public LicenseRefusedException() : base("The licence was refused: the evaluation period has expired.") { }
    }

    public class __n7f6da546940e236f99d92d95
    {
        static void Refuse() { throw new LicenseRefusedException(); }

        // The licence type handed to an activation callback (010 mGlob.5 OnLicenseActivated).
        public enum __n1c46d5f1dd713e11838ae543 { }

        public void __nedae0eed7dcbe41a548ef461(string value) { Refuse(); }
        public void __n0286482454c0813bfd5263ee(string value) { Refuse(); }
        public void __nd14631f94615b613f290892d(string value) { Refuse(); }
        public void mKNqpZ(string value) { Refuse(); }
        public void p9q9mZ(string value) { Refuse(); }
        public void bfoznZ(string value) { Refuse(); }
        public void GTOzg(string value, out bool result) { result = false; Refuse(); }
        public void __nbb621e6121d9ca98affb6f48(string name, string version, short status) { Refuse(); }
        public string __nad369ca0439ac2cc733ce61f() { Refuse(); return null; }
        public string __n6e6aca1edcbdccfba2467203() { Refuse(); return null; }
        public string __n60bd128676de680ef6b23239() { Refuse(); return null; }
        public string __n6b33a9cdf27eec731fdabf51() { Refuse(); return null; }
        public Dictionary<string, string> bsSRS() { Refuse(); return null; }
        public bool VNFoK() { Refuse(); return true; }
    }
}
