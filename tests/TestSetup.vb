' The game keeps shared state (DrawMod.TGame, BitmapStore): its tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
