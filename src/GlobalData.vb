Module GlobalData
    Public MapCellRecords(,,) As TextEffects.CachedTexture
    Public MapLayerRecords(,,) As TextEffects.CachedTexture
    Public StageRecords() As TextEffects.CachedTexture
    Public TileRecords(,) As TextEffects.CachedTexture
    Public TileOverlayRecords(,) As TextEffects.CachedTexture
    Public UnitRecords() As TextEffects.CachedTexture
    Public CommanderRecord As TextEffects.CachedTexture
    Public EnemyRecords() As TextEffects.CachedTexture
    Public AllyRecords() As TextEffects.CachedTexture
    Public WeaponRecords() As TextEffects.CachedTexture
    Public MagicRecords() As TextEffects.CachedTexture
    Public ItemRecords() As TextEffects.CachedTexture
    Public SkillRecords() As TextEffects.CachedTexture
    Public TerrainRecords() As TextEffects.CachedTexture
    Public EventRecords() As TextEffects.CachedTexture
    Public DialogRecords() As TextEffects.CachedTexture
    Public ScenarioRecords() As TextEffects.CachedTexture
    Public ReinforcementRecords() As TextEffects.CachedTexture
    Public ObjectiveRecords() As TextEffects.CachedTexture
    Public TriggerRecords() As TextEffects.CachedTexture
    Public RewardRecords() As TextEffects.CachedTexture
    Public ShopRecords() As TextEffects.CachedTexture
    Public StatusRecords() As TextEffects.CachedTexture
    Public EffectRecords() As TextEffects.CachedTexture
    Public AnimationRecords() As TextEffects.CachedTexture
    Public SoundRecords() As TextEffects.CachedTexture
    Public ImageRecords() As TextEffects.CachedTexture
    Public RankingRecords() As TextEffects.CachedTexture
    Public SaveRecords() As TextEffects.CachedTexture
    Public OptionRecords() As TextEffects.CachedTexture
    Public TeamRecords() As TextEffects.CachedTexture
    Public FormationRecords() As TextEffects.CachedTexture
    Public SupplyRecords() As TextEffects.CachedTexture
    Public ResearchRecords() As TextEffects.CachedTexture
    Public LevelRecords() As TextEffects.CachedTexture
    Public ClassRecords() As TextEffects.CachedTexture
    Public RaceRecords() As TextEffects.CachedTexture
    Public GrowthRecords() As TextEffects.CachedTexture
    Public DropRecords() As TextEffects.CachedTexture
    Public MessageRecords() As TextEffects.CachedTexture
    Public HintRecords() As TextEffects.CachedTexture
    Public CreditRecords() As TextEffects.CachedTexture
    Public BranchRecords() As TextEffects.CachedTexture
    Public RouteRecords() As TextEffects.CachedTexture
    Public WindowRecords() As TextEffects.CachedTexture
    Public CursorRecords() As TextEffects.CachedTexture

    Public ActiveBattle As WindowLayout
    Public ActiveSession As GameSettings2
    Public StartTicks As Long = 0
    Public IsLoaded As Boolean = False


    Public IsFullscreen As Boolean = False
End Module
