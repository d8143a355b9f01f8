' A two-wheel drive with no chip and no texture: a pull-up holds both reverse inputs high
[robot]
name = Reverse
width = 60
height = 80

[device = drive]
name = drive
maxspeed = 0.1
acceleration = 0.2
deceleration = 0.2

[wire]
connect = drive, lr
connect = drive, rr
pullup = 10000
