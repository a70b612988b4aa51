' Mono's configuration system is not safe for parallel first reads (WCF clients read App.config), so the
' test classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
