namespace DMFactory
{
    public class DMCoiComAssemblyInfo : AssemblyInfoBase
    {
        public DMCoiComAssemblyInfo() : base("DMCoiCom_NET", "fb49c9d913051d42") { }
    }

    public class RensaLorAssemblyInfo : AssemblyInfoBase
    {
        public RensaLorAssemblyInfo() : base("RensaLor", "51c673af5c8110da") { }
    }

    public class DMVBLibBAssemblyInfo : AssemblyInfoBase
    {
        public DMVBLibBAssemblyInfo() : base("DMVBLibB_NET", "067e7ec3e6e1ca49") { }
    }

    public class DMXLLibBAssemblyInfo : AssemblyInfoBase
    {
        public DMXLLibBAssemblyInfo() : base("DMXLLibB_NET", "8062ae140bb3f9a7") { }
    }

    public class DMLinkLibBAssemblyInfo : AssemblyInfoBase
    {
        public DMLinkLibBAssemblyInfo() : base("DMLinkLibB_NET", "602bdd5cf9d851b4") { }
    }

    public class BelroRenAssemblyInfo : AssemblyInfoBase
    {
        public BelroRenAssemblyInfo() : base("BelroRen_NET", "41e79950fef0fdc0") { }
    }

    public class DMPresLinkPPTDispatcherAssemblyInfo : AssemblyInfoBase
    {
        public DMPresLinkPPTDispatcherAssemblyInfo() : base("DMPresLinkPPT_NET", "f913bbbbf69afa16") { }
    }

    public class LanteRenDispatcherAssemblyInfo : AssemblyInfoBase
    {
        public LanteRenDispatcherAssemblyInfo() : base("LanteRen_NET", "6d4b47c06b00abd8") { }
    }
}
