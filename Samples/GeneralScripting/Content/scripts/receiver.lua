-- Counts the awards the supplies plate signals.
function on_signal(event)
    state.awards = (state.awards or 0) + 1
end
