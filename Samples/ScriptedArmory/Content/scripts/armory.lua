-- Stepping on the plate arms the player with a tuned launcher, pushes the crate aside and opens the gate.
function on_trigger_enter(event)
    if state.armed then return end
    local p = game.find('Player Spawn')
    game.give_weapon(p, 'launcher'); game.equip_weapon(p, 'launcher')
    game.configure_weapon(p, 'launcher', 'damage', 90); game.configure_weapon(p, 'launcher', 'shot_interval', 0.5)
    game.push_body(game.ref('crate'), -8, 0)
    game.open_door(target, true)
    state.armed = true
end
