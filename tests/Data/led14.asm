; Lights the LED on RB2.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        bsf     STATUS, RP0
        bcf     TRISB, 2
        bcf     STATUS, RP0
        bsf     PORTB, 2
        goto    $
        end
