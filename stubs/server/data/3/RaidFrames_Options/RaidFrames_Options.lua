-- RaidFrames_Options
local frame = CreateFrame("Frame")
frame:RegisterEvent("PLAYER_LOGIN")
frame:SetScript("OnEvent", function() print("RaidFrames_Options loaded") end)
